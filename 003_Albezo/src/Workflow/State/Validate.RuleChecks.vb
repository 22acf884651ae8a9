' Checks a workflow state definition, identified by a GUID passed as a string, against a set of
' configuration rules, each private function returning True when its rule holds and False at the
' first violation. Most functions build SQL text with one positional ? placeholder, bind the
' definition id as a Guid parameter, run it through a DBAccess instance with ExecuteScalar or
' ExecuteReader, and decide from a count or from whether any row comes back. Several rules instead
' list the definition's non-deleted process definitions and pass each id to a per-process helper
' elsewhere in the class, stopping at the first False. Each function that creates a DBAccess
' releases it, and closes any reader, in a Finally block. Failures are rethrown as a new Exception
' carrying the original message and inner exception.
Imports System.Data.Common
Imports Albezo.CommonServices.DataAccess

Namespace Workflow.State
    Partial Public Class Validate

#Region " Validate Class Functions "
#Region "Validate Entity Type"
        ''' <summary>
        ''' Counts the non-deleted steps of a non-deleted 'Project' definition whose step code
        ''' matches no non-deleted ProjectPhase code; the rule holds only when that count is zero.
        ''' For example, steps coded A, B and C against phases A and B give a count of 1, so the
        ''' result is False. A definition whose Entity is not 'Project' matches no rows and
        ''' therefore passes.
        ''' </summary>
        Private Function ValidateProjectStates(sWorkflowStateDefinitionId As String) As Boolean
            ValidateProjectStates = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oCode As Object
            Dim isValid As Boolean = True

            Try
                With builder
                    .Append(" select count(1) ")
                    .Append(" from workflowstatedefinition wfsd  WITH (NOLOCK) inner join workflowstatestep wfss  WITH (NOLOCK) on wfsd.WorkflowStateDefinitionId = wfss.WorkflowStateDefinitionId  ")
                    .Append(" where wfss.deleted = 0x0 and  wfsd.deleted = 0x0  and wfsd.Entity = 'Project' ")
                    ' The correlated NOT EXISTS keeps only steps whose code has no live
                    ' counterpart, so a phase that is itself soft-deleted counts as missing.
                    .Append(" and not exists ( select code from ProjectPhase where deleted = 0x0 and code = wfss.code ) ")
                    .Append(" and wfsd.workflowstatedefinitionid = ? ")
                End With
                ' The id arrives as a string and is converted by GetGUID so the value is bound as
                ' DbType.Guid; it fills the single ? placeholder in the query.
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                oCode = dba.ExecuteScalar(builder.ToString, arrParam, CommandType.Text)

                If Not oCode Is Nothing Then
                    ' oCode is an Object, so this comparison is resolved at run time against the
                    ' returned count; any value above zero means at least one orphan step code.
                    If oCode > 0 Then ' One or more records
                        isValid = False
                    End If
                End If
                ' isValid starts True, so a Nothing result from the scalar call also leaves the
                ' rule passing.
                ValidateProjectStates = isValid
            Catch ex As Exception
                ' The new Exception keeps the message and the caught exception's InnerException
                ' but not the caught exception itself, so callers see a plain Exception type.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                builder = Nothing
                If Not dba Is Nothing Then
                    ' Running in Finally means the data access objects are released on both the
                    ' success path and the rethrow path.
                    dba.ReleaseObjects()
                End If
            End Try
        End Function
        ''' <summary>
        ''' Same rule as ValidateProjectStates for 'Opportunity' definitions, with step codes
        ''' checked against the non-deleted OpportunityStatus codes; zero orphan codes means True.
        ''' </summary>
        Private Function ValidateOpportunityStates(sWorkflowStateDefinitionId As String) As Boolean
            ValidateOpportunityStates = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oCode As Object
            Dim isValid As Boolean = True

            Try

                With builder
                    .Append(" select count(1) ")
                    .Append(" from workflowstatedefinition wfsd  WITH (NOLOCK) inner join workflowstatestep wfss  WITH (NOLOCK) on wfsd.WorkflowStateDefinitionId = wfss.WorkflowStateDefinitionId  ")
                    .Append(" where wfss.deleted = 0x0 and  wfsd.deleted = 0x0  and wfsd.Entity = 'Opportunity' ")
                    .Append(" and not exists ( select code from OpportunityStatus  WITH (NOLOCK) where deleted = 0x0 and code = wfss.code ) ")
                    .Append(" and wfsd.workflowstatedefinitionid = ? ")
                End With
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                oCode = dba.ExecuteScalar(builder.ToString, arrParam, CommandType.Text)

                If Not oCode Is Nothing Then
                    If oCode > 0 Then ' One or more records
                        isValid = False
                    End If
                End If
                ValidateOpportunityStates = isValid
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                builder = Nothing
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try
        End Function
#End Region

#Region "Validate GlobalWorkgroup"
        ''' <summary>
        ''' Fails the definition if any live GGP access entry on a transition leaving one of its
        ''' steps names a participant id that is not a live GlobalWorkgroup. Only existence matters,
        ''' so the query selects access ids and the reader is inspected for a first row rather than
        ''' counted.
        ''' </summary>
        Private Function ValidateGlobalWorkGroup(sWorkflowStateDefinitionId As String) As Boolean
            ValidateGlobalWorkGroup = False
            Dim oReader As IDataReader = Nothing
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim isValid As Boolean = True

            Try

                With builder
                    .Append(" SELECT wsta.WorkflowStateTransAccessId ")
                    .Append(" FROM WorkflowStateTransitionAccess wsta  WITH (NOLOCK) INNER JOIN ")                 ' inner join of workflowstateTransitionaccess with workflowStateTransition
                    .Append(" WorkflowStateTransition wfst  WITH (NOLOCK) ON wsta.TransitionId = wfst.TransitionId ")
                    .Append(" WHERE wsta.Deleted = 0x0 AND wfst.Deleted = 0x0 and wsta.ParticipantType IN ('GGP')  ")
                    ' A soft-deleted GlobalWorkgroup counts as absent here, so referencing a
                    ' deleted group fails the rule just as a missing one does.
                    .Append(" AND NOT EXISTS ( SELECT gw.GlobalWorkGroupID FROM GlobalWorkgroup gw  WITH (NOLOCK) WHERE gw.deleted = 0x0 AND gw.GlobalWorkGroupID = wsta.ParticipantId)  ")
                    .Append(" and wsta.transitionid in ")
                    ' Scopes the access rows to transitions whose FromStateId is a live step of
                    ' this definition; without this nested filter the query would check access
                    ' entries of every definition.
                    .Append(" ( select wfst.transitionid from WorkflowStateTransition wfst  WITH (NOLOCK) where wfst.deleted = cast(0  as bit) and wfst.fromstateid in ")
                    .Append("   ( select wfss.StateStepId from WorkflowStateStep wfss  WITH (NOLOCK) where wfss.deleted = 0x0 and wfss.WorkflowStateDefinitionId = ? ) ")
                    .Append(" )")
                End With
                ' Add WorkflowStateDefinitionId
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader, so
                ' closing the reader in Finally also closes the connection.
                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)
                ' The loop acts as an if: reading one row is enough to mark the rule broken, and
                ' Exit While avoids reading the rest.
                While oReader.Read()
                    isValid = False
                    Exit While
                End While

                ValidateGlobalWorkGroup = isValid
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader is closed before ReleaseObjects so the connection opened for it is
                ' shut on every path, including after an exception.
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try
        End Function
#End Region

#Region "Validate Workgroup"
        ''' <summary>
        ''' Workgroup counterpart of ValidateGlobalWorkGroup: any live WGP access entry on a
        ''' transition from this definition's steps whose ParticipantId is not a live Workgroup
        ''' makes the result False.
        ''' </summary>
        Private Function ValidateWorkGroup(sWorkflowStateDefinitionId As String) As Boolean
            ValidateWorkGroup = False
            Dim oReader As IDataReader = Nothing
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim isValid As Boolean = True

            Try

                With builder
                    .Append(" SELECT wsta.WorkflowStateTransAccessId ")
                    .Append(" FROM WorkflowStateTransitionAccess wsta  WITH (NOLOCK) INNER JOIN ")
                    .Append(" WorkflowStateTransition wfst  WITH (NOLOCK) ON wsta.TransitionId = wfst.TransitionId ")
                    .Append(" WHERE wsta.Deleted = 0x0 AND wfst.Deleted = 0x0 and wsta.ParticipantType IN ('WGP')  ")
                    ' Soft-deleted workgroups are treated as missing, exactly like ids with no
                    ' Workgroup row at all.
                    .Append(" AND NOT EXISTS ( SELECT wg.WorkGroupID FROM Workgroup wg  WITH (NOLOCK) WHERE wg.deleted = 0x0 AND wg.WorkGroupID = wsta.ParticipantId)  ")
                    .Append(" and wsta.transitionid in ")
                    .Append(" ( ")
                    .Append("    select wfst.transitionid from WorkflowStateTransition wfst  WITH (NOLOCK) where wfst.deleted = cast(0  as bit) and wfst.fromstateid in ")
                    .Append("       ( select wfss.StateStepId from WorkflowStateStep wfss  WITH (NOLOCK) where wfss.deleted = 0x0 and wfss.WorkflowStateDefinitionId = ?  ) ")
                    .Append(" ) ")
                End With

                ' Add WorkflowStateDefinitionId
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)
                While oReader.Read()
                    isValid = False
                    Exit While
                End While

                ValidateWorkGroup = isValid
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try
        End Function
#End Region

#Region "Validate Step Assignment"

#Region "UDF participant assignment"
        ''' <summary>
        ''' Checks every live UDF-type participant on the live process steps of this definition's
        ''' process definitions. Each participant code must match a TitleDefinition whose
        ''' AssociatedEntity is RES, ROL or CON, and HasInvalidUDFAssignment must not return True;
        ''' the first failing row returns False, and no UDF rows at all returns True.
        ''' </summary>
        Private Function ValidateStepUDFParticipantAssignment(sWorkflowStateDefinitionId As String) As Boolean
            ValidateStepUDFParticipantAssignment = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oReader As IDataReader = Nothing

            Try

                With builder
                    .Append("select wpd.WorkflowProcessDefinitionID, wps.ProcessStepID, wps.ParticipantCode, td.AssociatedEntity, wsd.Entity ")
                    .Append(" from WorkflowProcessDefinition wpd  WITH (NOLOCK) inner join WorkflowProcessStep wps  WITH (NOLOCK) ")
                    .Append(" on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0 and wps.ParticipantType = 'UDF' ")
                    .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                    ' The left outer join keeps UDF steps whose ParticipantCode has no
                    ' TitleDefinition, so they still reach the loop with no AssociatedEntity
                    ' value, which cannot match RES, ROL or CON, and they fail instead of being
                    ' skipped.
                    .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wps.ParticipantCode = td.Item ")
                    .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")
                End With

                ' Add WorkflowStateDefinitionId
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)

                While oReader.Read()
                    ' Column 3 is td.AssociatedEntity and column 4 is wsd.Entity; both are
                    ' upper-cased so stored values in any letter case compare equal to the
                    ' upper-case literals.
                    Dim strEntityTyp As String = oReader.GetValue(3).ToString.ToUpper()
                    Dim strPartTyp As String = oReader.GetValue(4).ToString.ToUpper()
                    ' Example: a code whose title is associated with 'rol' becomes ROL and goes on
                    ' to the helper; one associated with any other value, or with none, returns
                    ' False immediately.
                    If strEntityTyp = "RES" Or strEntityTyp = "ROL" Or strEntityTyp = "CON" Then

                        ' All rows belong to one state definition, so wsd.Entity is the same on
                        ' every row and this helper is called with identical arguments once per
                        ' matching row; a True result from it fails the whole rule.
                        If HasInvalidUDFAssignment(sWorkflowStateDefinitionId, strPartTyp) = True Then
                            Return False
                        End If
                        ' valid title
                        Continue While
                    Else
                        ' udf is of not type Res/Rol/Con
                        Return False
                    End If
                End While
                'no udf data present in twfpss
                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try

        End Function
#End Region
#End Region

#Region "Validate Step Escalation"

#Region "UDF escalation scenario"
        ''' <summary>
        ''' Same check as ValidateStepUDFParticipantAssignment, applied to live UDF escalation
        ''' entries attached to live process steps: each escalation ParticipantCode must map to a
        ''' RES, ROL or CON title and HasInvalidUDFEscalation must not return True.
        ''' </summary>
        Private Function ValidateStepUDFParticipantEscalation(sWorkflowStateDefinitionId As String) As Boolean
            ValidateStepUDFParticipantEscalation = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oReader As IDataReader = Nothing

            Try
                With builder
                    .Append(" select wpd.WorkflowProcessDefinitionID, wps.ProcessStepID, wpe.ParticipantCode, td.AssociatedEntity, wsd.Entity ")
                    .Append(" from WorkflowProcessDefinition wpd  WITH (NOLOCK)  ")
                    .Append(" inner join WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0  ")
                    ' The escalation join carries the UDF filter, so steps without UDF escalations
                    ' produce no rows and contribute nothing to the result.
                    .Append(" inner join WorkflowProcessEscalation wpe  WITH (NOLOCK) on wps.ProcessStepID = wpe.ProcessStepID and wpe.Deleted = 0x0  and wpe.ParticipantType = 'UDF'  ")
                    .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                    .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpe.ParticipantCode = td.Item  ")
                    .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0  ")
                End With

                ' Add WorkflowStateDefinitionId
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)

                While oReader.Read()
                    ' These ordinal reads depend on the select order: index 3 is the title's
                    ' AssociatedEntity and index 4 the state definition's Entity.
                    Dim strEntityTyp As String = oReader.GetValue(3).ToString.ToUpper()
                    Dim strPartTyp As String = oReader.GetValue(4).ToString.ToUpper()

                    If strEntityTyp = "RES" Or strEntityTyp = "ROL" Or strEntityTyp = "CON" Then
                        ' Called again for every passing row with the same definition id and
                        ' entity; the first True ends the check with False.
                        If HasInvalidUDFEscalation(sWorkflowStateDefinitionId, strPartTyp) = True Then
                            Return False
                        End If
                        ' valid title
                        Continue While
                    Else
                        ' udf is of not type Res/Rol/Con
                        Return False
                    End If
                End While
                'no udf data present in twfpss
                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try

        End Function
#End Region

#Region "Validate Step Notification"

#Region "UDF notification scenario"
        ''' <summary>
        ''' Notification variant of the UDF checks: live UDF notification entries on live process
        ''' steps must each resolve to a RES, ROL or CON title, and HasInvalidUDFNotification must
        ''' not return True.
        ''' </summary>
        Private Function ValidateStepUDFParticipantNotification(sWorkflowStateDefinitionId As String) As Boolean
            ValidateStepUDFParticipantNotification = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oReader As IDataReader = Nothing

            Try
                With builder
                    .Append(" select wpd.WorkflowProcessDefinitionID, wps.ProcessStepID, wpn.ParticipantCode, td.AssociatedEntity, wsd.Entity ")
                    .Append(" from WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
                    .Append(" inner join WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0 ")
                    .Append(" inner join WorkflowProcessNotification wpn  WITH (NOLOCK) on wps.ProcessStepID = wpn.ProcessStepID and wpn.Deleted = 0x0  and wpn.ParticipantType = 'UDF' ")
                    .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                    ' As in the other UDF checks, an unmatched ParticipantCode still yields a row,
                    ' which then fails the type test.
                    .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpn.ParticipantCode = td.Item ")
                    .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")
                End With

                ' Add WorkflowStateDefinitionId
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)

                While oReader.Read()
                    Dim strEntityTyp As String = oReader.GetValue(3).ToString.ToUpper()
                    Dim strPartTyp As String = oReader.GetValue(4).ToString.ToUpper()

                    If strEntityTyp = "RES" Or strEntityTyp = "ROL" Or strEntityTyp = "CON" Then
                        ' The reader's row order is not fixed by the query, but since any failing
                        ' row returns False the outcome does not depend on it.
                        If HasInvalidUDFNotification(sWorkflowStateDefinitionId, strPartTyp) = True Then
                            Return False
                        End If
                        ' valid title
                        Continue While
                    Else
                        ' udf is of not type Res/Rol/Con
                        Return False
                    End If
                End While
                'no udf data present in twfpss
                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try

        End Function
#End Region
#End Region

#End Region

#Region "Validate State Step For Initial State Flag"
        ''' <summary>
        ''' Passes only when the definition has exactly one live step flagged InitialState. Example:
        ''' counts of 0, 1 and 2 give False, True and False, so a definition with no steps at all
        ''' fails.
        ''' </summary>
        Private Function ValidateInitialState(sWorkflowStateDefinitionId As String) As Boolean
            ValidateInitialState = False
            Dim oCode As Object
            Dim strQuery As String = String.Empty
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList

            Try
                ' Count the initial states in the state step table
                strQuery = "SELECT count(1) FROM WorkflowStateStep  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? and InitialState=1 and Deleted=0"
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                oCode = dba.ExecuteScalar(strQuery, arrParam, CommandType.Text)

                If Not oCode Is Nothing Then
                    ' Convert.ToInt32 normalises whatever numeric type the provider returns for
                    ' count(1) before the comparisons.
                    Dim statuscount As Integer = Convert.ToInt32(oCode)
                    If statuscount = 1 Then
                        'Exactly one initial state is defined.
                        ValidateInitialState = True
                    ElseIf statuscount > 1 Then
                        'If there is more than 1 initial state defined.
                        ValidateInitialState = False
                    Else
                        ValidateInitialState = False
                    End If
                Else
                    ' A missing scalar is treated as a failure here, unlike the Project and
                    ' Opportunity state checks, which pass on Nothing.
                    Return False
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try

        End Function
#End Region

#Region "Validate Joins"
        ''' <summary>
        ''' Returns whether joins have been configured adequately
        ''' </summary>
        ''' <param name="sWorkflowStateDefinitionId">WorkflowStateDefinitionId</param>
        ''' <returns>TRUE OR FALSE </returns>
        ''' <remarks></remarks>
        Private Function ValidateJoins(sWorkflowStateDefinitionId As String) As Boolean
            ValidateJoins = False
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim builder As New System.Text.StringBuilder
            Dim oReader As IDataReader = Nothing
            Try
                ' Selects each live process definition of this state definition so the joins are
                ' checked one process at a time.
                builder.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? And Deleted=0")
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)
                While oReader.Read()
                    ' CheckJoins receives no process id of its own, so it is called right after
                    ' this populate step for the same row; keep the two calls paired and in this
                    ' order.
                    PopulateJoinTransitionStruct(oReader.GetValue(0).ToString())
                    ' The first process definition that fails stops the loop, and the Finally
                    ' block still closes the reader and its connection.
                    If CheckJoins() = False Then
                        Return False
                    End If
                End While
                ' A definition with no live process definitions has nothing to check, so the rule
                ' passes.
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try
        End Function
#End Region

#Region "Validate Split"
        ''' <summary>
        ''' Split counterpart of ValidateJoins: for each live process definition
        ''' PopulateTransitionStruct runs and then CheckSplit, which takes no id; any False ends
        ''' with False and an empty list of processes passes.
        ''' </summary>
        Private Function ValidateSplits(sWorkflowStateDefinitionId As String) As Boolean
            ValidateSplits = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oReader As IDataReader = Nothing

            Try
                builder.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK)  WHERE WorkflowStateDefinitionId=? and Deleted=0")

                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)
                While oReader.Read()
                    PopulateTransitionStruct(oReader.GetValue(0).ToString())
                    If CheckSplit() = False Then
                        Return False
                    End If
                End While
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If

                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try
        End Function
#End Region

#Region "Validate Split Conditions(Within split one condition should have one from status and one To status)"
        ''' <summary>
        ''' Runs CheckSplitConfiguration on every step id returned by GetStepsWithSplits; a
        ''' non-empty message for any step fails the rule, and no split steps means True.
        ''' </summary>
        Private Function ValidateSplitConditions(sWorkflowStateDefinitionId As String) As Boolean
            ValidateSplitConditions = False
            Dim arrSplitStepIds As New ArrayList
            Dim sSplitStepId As String = String.Empty
            Dim sErrMsg As String = String.Empty

            Try
                ' AddRange copies the step ids into a local ArrayList, so the loop iterates a list
                ' owned by this function.
                arrSplitStepIds.AddRange(GetStepsWithSplits(sWorkflowStateDefinitionId))
                For Each sSplitStepId In arrSplitStepIds
                    Dim err As String = CheckSplitConfiguration(sSplitStepId)
                    ' Only the message length is used; its text is discarded here.
                    If err.Length > 0 Then Return False
                Next
                Return True
            Catch ex As Exception
                ' No DBAccess is created in this function, so there is no Finally; exceptions from
                ' the helpers are rewrapped the same way as elsewhere.
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Function
#End Region

#Region "Validate Entry point and end point of a Workflow (To and from connections)"
        ''' <summary>
        ''' For each live process definition, ProcessSteps gives a verdict on that process id; the
        ''' first False fails the whole definition, and a definition with no process definitions
        ''' passes.
        ''' </summary>
        Private Function ValidateConnections(sWorkflowStateDefinitionId As String) As Boolean
            ValidateConnections = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oReader As IDataReader = Nothing

            Try
                builder.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK)  WHERE WorkflowStateDefinitionId=? and Deleted=0")

                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)
                While oReader.Read()
                    If ProcessSteps(oReader.GetValue(0).ToString()) = False Then
                        Return False
                    End If
                End While
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If

                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If

            End Try
        End Function
#End Region

#Region "Validate Previous Steps status"
        ''' <summary>
        ''' When user comes from Done node and lands to other steps verify that user can not navigate beyond Done status
        ''' </summary>
        ''' <param name="sWorkflowStateDefinitionId">WorkflowStateDefinitionId</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Private Function ValidatePreviousStepsStatus(sWorkflowStateDefinitionId As String) As Boolean
            ValidatePreviousStepsStatus = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oReader As IDataReader = Nothing
            Try
                builder.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK)  WHERE WorkflowStateDefinitionId=? and Deleted=0")
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)
                While oReader.Read()
                    ' Each process definition is checked on its own; a single failing process
                    ' makes the rule fail, while zero processes leave it True.
                    If CheckPreviousStepStatus(oReader.GetValue(0).ToString()) = False Then
                        Return False
                    End If
                End While
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If

                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try
        End Function
#End Region

#Region "Validate Multiple Transition "
        ''' <summary>
        ''' Fails when two or more live transitions share the same FromStateId and ToStateId among
        ''' transitions leaving this definition's steps. Example: transitions A to B, A to B and A
        ''' to C group into counts 2 and 1; the derived table keeps the 2, a row comes back, and the
        ''' result is False.
        ''' </summary>
        Private Function ValidateMultipleTransition(sWorkflowStateDefinitionId As String) As Boolean
            ValidateMultipleTransition = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As ArrayList = Nothing
            Dim oReader As IDataReader = Nothing
            Dim o As Object = Nothing
            Try
                ' Create query to find if there are multiple transitions between two statuses
                builder.Append("SELECT MultipleTransition FROM( ")

                ' Grouping on the ordered pair counts transitions per direction, so B to A is a
                ' separate group from A to B and does not count as a duplicate.
                builder.Append("SELECT count(1) as MultipleTransition, FromStateId, ToStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE FromStateId IN(")
                builder.Append("SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=?) ")
                ' This Deleted=0 filters the transitions, not the steps in the IN list; the
                ' derived table DT keeps only pairs counted more than once.
                builder.Append("AND Deleted=0  Group by FromStateId, ToStateId ) DT WHERE MultipleTransition>1")

                ' Add WorkflowStateDefinitionId
                arrParam = New ArrayList
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                ' Only the presence of a first row matters; the count value itself is never
                ' inspected.
                o = dba.ExecuteScalar(builder.ToString, arrParam, CommandType.Text)
                ' Any returned value, whatever the count, means a duplicate pair exists; Nothing
                ' is taken to mean the filtered query returned no rows.
                If Not o Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If
            End Try
        End Function

#End Region

#Region "Validate Assignment With Previous Step Id"
        ''' <summary>
        ''' Hands each live process definition id to CheckAssignmentPreviousStepId and fails on its
        ''' first False; with no process definitions the rule passes.
        ''' </summary>
        Private Function ValidateAssignmentPreviousStepId(sWorkflowStateDefinitionId As String) As Boolean
            ValidateAssignmentPreviousStepId = False
            Dim builder As New System.Text.StringBuilder
            Dim dba As New DBAccess
            Dim arrParam As New ArrayList
            Dim oReader As IDataReader = Nothing
            Try
                builder.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK)  WHERE WorkflowStateDefinitionId=? and Deleted=0")
                ' Add WorkflowStateDefinitionId
                arrParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                oReader = dba.ExecuteReader(builder.ToString, arrParam, CommandType.Text, CommandBehavior.CloseConnection)
                While oReader.Read()
                    If CheckAssignmentPreviousStepId(oReader.GetValue(0).ToString()) = False Then
                        Return False
                    End If
                End While
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If

                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If

            End Try
        End Function
#End Region

#End Region

    End Class
End Namespace
