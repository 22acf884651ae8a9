' Starts, cancels and queries workflow process instances for business entities, storing them in
' SQL tables through DBAccess. CreateWorkFlow is the main path. ProcessInstance reads the first
' row of a dataset and compares its original, current and from-state values to decide whether to
' cancel running instances and start a new one. CreateWorkflowProcessInstance then finds a
' matching definition and copies its steps, transitions, escalations, notifications, splits and
' joins into instance tables, in an order the later copies depend on. The new instance's initial
' step is handed to a Shapes.Provider, and the remaining public methods each wrap one private
' query or insert, most behind a feature check.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Workflow.Shapes
Imports Albezo.Workflow.Filters
Imports Albezo.Workflow.ProcessInstance
Imports Albezo.Core

Namespace Workflow.Instances
    ''' <summary>
    ''' Each data method builds and releases its own DBAccess, so between calls an instance holds
    ''' only configuration. Set sConnString, sProviderString and iCommandTimeOut before calling any
    ''' method if the defaults are not wanted.
    ''' </summary>
    Public Class Process


#Region "Viarables and Objecst declarations"
        Private oTrans As IDbTransaction
        Private oAdapter As IDataAdapter
        Private oReader As IDataReader
        Private sResourceId As String
        ''' <summary>
        ''' Assigned by CreateWorkFlow and GetProcessDefinitionID; nothing in this class reads it
        ''' back, and each call passes its token explicitly instead.
        ''' </summary>
        Private oPToken As SecurityToken
        ''' <summary>
        ''' When empty, every data method uses DBAccess's parameterless constructor; otherwise it
        ''' passes this string with sProviderString. ProcessLog in InsWFProcessInstance and
        ''' WFCancel, and Shapes.Provider in CreateWorkFlow, receive the literal "SqlClient" rather
        ''' than sProviderString.
        ''' </summary>
        Public sConnString As String = String.Empty
        Public sProviderString As String = "SqlClient"
        ''' <summary>
        ''' Only CheckIfWorkflowInstanceExist, WFCancel, GetSDRDefinition, GetSDRValue and
        ''' IsInitiator pass this value to DBAccess. Every other query passes 0 directly, so
        ''' changing this field does not affect those queries.
        ''' </summary>
        Public iCommandTimeOut As Integer = 30

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Returns DisableEdit's 0 or 1 for the token's resource id; no feature check is made. Like
        ''' every public method here, failures inside the Try are rethrown as a new Exception with
        ''' the same message and the caught exception as inner exception.
        ''' </summary>
        Public Function DisableModifications(ByVal oToken As SecurityToken, ByVal strEntityID As String, ByVal StateDefId As String, ByVal sCode As String, Optional ByVal sType As String = "") As Integer
            Try
                Return DisableEdit(strEntityID, StateDefId, sCode, oToken.ResourceId, sType)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' The token is not consulted; IsInitiator receives the explicit strResID, not
        ''' oToken.ResourceId.
        ''' </summary>
        Public Function CheckIsInitiator(ByVal oToken As SecurityToken, ByVal strResID As String, ByVal strEntityID As String) As Boolean
            Try
                Return IsInitiator(strResID, strEntityID)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Tries to start a new instance from the first row of the dataset's first table and runs
        ''' its initial step. When no instance starts and bEditFromUI is set, the row's transition
        ''' moves the existing workflow through GotoState instead. ProcessInstance parses sCopy as a
        ''' number; 0 means the row's original-state and from-state columns are read.
        ''' </summary>
        Public Sub CreateWorkFlow(ByVal oToken As SecurityToken, ByVal oDataset As DataSet, ByVal sCopy As String, Optional ByVal bEditFromUI As Boolean = False)
            Dim sProcessInstanceId As String = String.Empty
            Dim sInitialStepId As String
            Dim sTransitionStateId As String = String.Empty
            Dim sTransitionStateDefId As String = String.Empty
            Dim sTransitionShapeCode As String = String.Empty
            Dim sTransitionId As String = String.Empty

            Try
                Me.oPToken = oToken

                ' ProcessInstance can cancel the entity's running instances before it tries to
                ' create a new one, so it changes data even when it returns an empty id.
                sProcessInstanceId = ProcessInstance(oDataset, oToken.ResourceId, sCopy)

                If sProcessInstanceId.Length > 0 Then

                    ' WFGetInitialStep returns the step instance flagged FirstStep, or it flags
                    ' and returns one with no incoming transition. An empty string comes back when
                    ' neither exists, and that value still reaches the provider below.
                    sInitialStepId = WFGetInitialStep(sProcessInstanceId)

                    ' The provider is built for the initial step id, and its shape's process
                    ' method runs that step with the caller's token.
                    Dim oProcessProv As Shapes.Provider = New Shapes.Provider(oToken, sInitialStepId, sConnString, "SqlClient")
                    oProcessProv.oShape.process(oToken, sInitialStepId)

                Else

                    ' Columns are read by position. Column 8 holds the transition id, as in
                    ' ProcessInstance, and columns 0, 1, 2 and 4 feed GotoState below.
                    Dim oRow As DataRow = oDataset.Tables(0).Rows(0)
                    ' The inner AndAlso runs IsTransitionToSelf only when a transitionid column
                    ' exists at a position after the first. The outer And does not short-circuit,
                    ' so that query runs even when bEditFromUI is False. GotoState is reached only
                    ' for UI edits whose transition has differing from and to states.
                    If bEditFromUI And (oDataset.Tables(0).Columns.IndexOf("transitionid") > 0 AndAlso Not IsTransitionToSelf(CType(oRow.ItemArray(8), String))) Then

                        sTransitionStateDefId = CType(oRow.ItemArray(2), String)
                        ' GetStateId maps the state code in column 4 to a StateStepId within the
                        ' state definition in column 2; an empty result skips GotoState.
                        sTransitionStateId = GetStateId(sTransitionStateDefId, CType(oRow.ItemArray(4), String))
                        sTransitionShapeCode = CType(oRow.ItemArray(1), String)
                        sTransitionId = CType(oRow.ItemArray(0), String)

                        If sTransitionStateId.Length > 0 Then

                            Dim oProcessProv As Shapes.Provider = New Shapes.Provider(oToken, sTransitionStateId, sConnString, "SqlClient")
                            ' GotoState receives the state definition id, an empty string, the
                            ' resolved state id, and then columns 1 and 0 of the row as its last
                            ' two arguments.
                            oProcessProv.oShape.GotoState(oToken, sTransitionStateDefId, String.Empty, sTransitionStateId, sTransitionShapeCode, sTransitionId)

                        End If
                    End If
                    oRow = Nothing
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' The feature check sits outside the Try, so its exception reaches the caller unwrapped.
        ''' Not binds tighter than And, so the call is refused only when the resource lacks the
        ''' feature and the token type is not "G". A "G" token passes whatever its features, and the
        ''' same rule applies to every check below.
        ''' </summary>
        Public Function GetProcessDefinitionIDByEntity(ByVal oToken As SecurityToken, ByVal strEntityID As String) As String

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.GetProcessDefinitionIDByEntity() - User Does not have required feature!")
            End If

            Try
                ' Returns the definition id found for the entity, or an empty string; see the
                ' summary on FindWorkflowProcessDefByEntity for which row wins.
                Return FindWorkflowProcessDefByEntity(strEntityID)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Wraps FindWorkflowProcessDefByState for callers that have a Boolean change flag instead
        ''' of the 0, 1 or 2 used internally. No entity id is passed, so the optional entity
        ''' argument keeps its default.
        ''' </summary>
        Public Function GetProcessDefinitionID(ByVal oToken As SecurityToken, ByVal strStateDefID As String, ByVal strState As String, ByVal orgState As String, ByVal bChanged As Boolean) As String

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.GetProcessDefinitionID() - User Does not have required feature!")
            End If

            Try
                Me.oPToken = oToken
                Dim ichanged As Integer
                ' True becomes 1 and False becomes 0. With 1, or with an empty orgState, the first
                ' query in FindWorkflowProcessDefByState is used. With 0 and a non-empty orgState,
                ' the query that also matches the from-state code is used.
                ichanged = CInt(IIf(bChanged, 1, 0))

                Return FindWorkflowProcessDefByState(strStateDefID, strState, orgState, ichanged)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try

        End Function

        ''' <summary>
        ''' Returns the ids, as strings, of the entity's instances whose completed flag is 0; an
        ''' empty list means none is running. No feature check is made.
        ''' </summary>
        Public Function CheckWFProcessRunning(ByVal oToken As SecurityToken, ByVal strEntityID As String) As ArrayList
            Try
                Return CheckIfWorkflowInstanceExist(strEntityID)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Inserts only the process instance row and returns its new id. The step, transition,
        ''' escalation, notification, split and join rows come from the other Add methods, which
        ''' must follow in the order CreateWorkflowProcessInstance uses, because each one joins on
        ''' rows written before it.
        ''' </summary>
        Public Function AddProcess(ByVal oToken As SecurityToken, ByVal strEntity As String, ByVal strEntityID As String, ByVal strResourceID As String, ByVal strWFProcessDefID As String) As String

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddProcess() - User Does not have required feature!")
            End If

            Try
                Return InsWFProcessInstance(strEntity, strEntityID, strResourceID, strWFProcessDefID)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Copies the definition's steps into step instances of the given instance. Run it after
        ''' AddProcess and before the transition, escalation, notification, split and join methods,
        ''' which select from these rows.
        ''' </summary>
        Public Sub AddProcessStep(ByVal oToken As SecurityToken, ByVal strWorkflowProcessDefID As String, ByVal strWorkflowProcessInstanceID As String, ByVal sEntity As String, ByVal sEntityId As String)

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddProcessStep() - User Does not have required feature!")
            End If

            Try
                InsWFProcessStepInstance(strWorkflowProcessDefID, strWorkflowProcessInstanceID, sEntity, sEntityId, oToken.ResourceId)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' The insert joins the process instance row and its step instance rows; if either is
        ''' missing, no transition instances are written and no error is raised.
        ''' </summary>
        Public Sub AddWFProcessTransitionInstance(ByVal oToken As SecurityToken, ByVal strWorkflowProcessDefID As String, ByVal strWorkflowProcessInstanceID As String)

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddWFProcessTransitionInstance() - User Does not have required feature!")
            End If

            Try
                InsWFProcessTransitionInstance(strWorkflowProcessDefID, strWorkflowProcessInstanceID)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Copies escalations only for step instances that already exist for this instance, so call
        ''' it after AddProcessStep.
        ''' </summary>
        Public Sub AddWFEscalationInstance(ByVal oToken As SecurityToken, ByVal strWFProcessInstanceID As String)

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddWFEscalationInstance() - User Does not have required feature!")
            End If

            Try
                InsWFEscalationInstance(strWFProcessInstanceID)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Only steps of type EML get rows here; AddSystemSurveyNotificationInstance writes the
        ''' same table for steps of type SAS.
        ''' </summary>
        Public Sub AddNotificationInstance(ByVal oToken As SecurityToken, ByVal strWFProcessInstanceID As String)

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddNotificationInstance() - User Does not have required feature!")
            End If

            Try
                InsWFNotificationInstance(strWFProcessInstanceID)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Covers steps of type SAS with the same columns and target table as
        ''' AddNotificationInstance.
        ''' </summary>
        Public Sub AddSystemSurveyNotificationInstance(ByVal oToken As SecurityToken, ByVal strWFProcessInstanceID As String)

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddSystemSurveyNotificationInstance() - User Does not have required feature!")
            End If

            Try
                InsWFSystemSurveyNotificationInstance(strWFProcessInstanceID)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' No feature check is made. WFCancel marks the active steps cancelled, marks the instance
        ''' completed and flags its UPL-step attachments deleted, recording the token's resource as
        ''' updater.
        ''' </summary>
        Public Sub Cancel(ByVal oToken As SecurityToken, ByVal ProcessInstanceId As String)
            Try
                WFCancel(ProcessInstanceId, oToken.ResourceId)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub
        ''' <summary>
        ''' Copies split decisions for the instance's step instances; call it after AddProcessStep
        ''' so the next-step lookups can find rows.
        ''' </summary>
        Public Sub AddWFSplit(ByVal oToken As SecurityToken, ByVal strWFProcessInstance As String)

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddWFSplit() - User Does not have required feature!")
            End If

            Try
                InsWFSplitInstance(strWFProcessInstance)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Copies join decisions for the instance's step instances; like the split copy, it depends
        ''' on the step instances existing.
        ''' </summary>
        Public Sub AddJoin(ByVal oToken As SecurityToken, ByVal strWFProcessInstance As String)

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.AddJoin() - User Does not have required feature!")
            End If

            Try
                InsWFJoinInstance(strWFProcessInstance)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Not read-only: when no step is flagged FirstStep, WFGetInitialStep flags the one it
        ''' picks before returning it.
        ''' </summary>
        Public Function GetInitialStep(ByVal oToken As SecurityToken, ByVal strWFProcessInstance As String) As String

            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") And oToken.Type <> "G" Then
                Throw New Exception("Albezo.Workflow.Instances.Process.GetInitialStep() - User Does not have required feature!")
            End If

            Try
                Return WFGetInitialStep(strWFProcessInstance)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try

        End Function

        ''' <summary>
        ''' Takes no token and makes no feature check. Returns the lookup table from GetSDRValue, or
        ''' Nothing when the entity row was not found and no lookup ran.
        ''' </summary>
        Public Function GetSDR(ByVal strEntity As String, ByVal strEntityID As String, ByVal sCode As String) As DataTable
            Try
                Return GetSDRValue(strEntity, strEntityID, sCode)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' The recorded updater is sResourceId, not the token's resource. Nothing is deleted; each
        ''' incomplete instance of the entity is cancelled through WFCancel.
        ''' </summary>
        Public Sub DeleteEntityWorkflow(ByVal oToken As SecurityToken, ByVal sEntityId As String, ByVal sResourceId As String)
            Try
                DeleteWorkflow(sEntityId, sResourceId)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Returns True only when the transition exists and its FromStateId equals its ToStateId.
        ''' CreateWorkFlow uses this to skip GotoState for transitions that leave the state
        ''' unchanged.
        ''' </summary>
        Private Function IsTransitionToSelf(ByVal sTransitionId As String) As Boolean
            Dim sbSQL As New System.Text.StringBuilder
            Dim oObject As Object
            Dim oDBAccess As DBAccess = Nothing
            Dim oParam As ArrayList = New ArrayList
            Dim bValue As Boolean = False

            Try
                ' Every data method uses this pattern: an empty connection string selects
                ' DBAccess's default constructor, otherwise the configured string and provider are
                ' used.
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                sbSQL.Append("SELECT 1 FROM WorkflowStateTransition  WITH (NOLOCK) WHERE FromStateId=ToStateId and TransitionId=?")

                oParam.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(sTransitionId)))
                oObject = oDBAccess.ExecuteScalar(sbSQL.ToString(), oParam, CommandType.Text, 0)
                oParam.Clear()
                ' When no row matches, the scalar is Nothing and the result stays False; only a
                ' scalar equal to 1 gives True.
                If Not oObject Is Nothing Then
                    If CType(oObject, Integer) = 1 Then
                        bValue = True
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                ' ReleaseObjects runs whether the query succeeded or threw, and each data method
                ' below ends with the same release step.
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return bValue
        End Function
        ''' <summary>
        ''' Returns the new instance id, or an empty string when entity, state definition or
        ''' resource id is empty, or when no definition matches. The entity id itself is not checked
        ''' for emptiness.
        ''' </summary>
        Private Function CreateWorkflowProcessInstance(ByVal strEntity As String, _
            ByVal strEntityID As String, ByVal strStateDefID As String, _
            ByVal strResourceID As String, _
            ByVal iChanged As Integer, _
            ByVal orgState As String, _
            Optional ByVal strState As String = "") As String
            Dim strWFProcessInstanceID As String = String.Empty
            Dim sWFProcessDefinitionID As String

            Try
                If String.Compare(strEntity, String.Empty) = 0 Then
                    Return strWFProcessInstanceID
                End If
                If String.Compare(strStateDefID, String.Empty) = 0 Then
                    Return strWFProcessInstanceID
                End If
                If String.Compare(strResourceID, String.Empty) = 0 Then
                    Return strWFProcessInstanceID
                End If

                ' iChanged and orgState choose which query FindWorkflowProcessDefByState runs;
                ' when several definitions match, the last row read is used.
                sWFProcessDefinitionID = FindWorkflowProcessDefByState(strStateDefID, strState, orgState, iChanged, strEntityID)
                If String.Compare(sWFProcessDefinitionID, String.Empty) = 0 Then
                    Return strWFProcessInstanceID
                End If

                '-- Create the instance records
                strWFProcessInstanceID = InsWFProcessInstance(strEntity, strEntityID, strResourceID, sWFProcessDefinitionID)
                ' Order matters here. Every later insert selects from this instance's
                ' WorkflowProcessStepInstance rows, and the transition insert also joins the
                ' WorkflowProcessInstance row. Moving the step insert after any of them would
                ' leave those tables with no rows for this instance.
                InsWFProcessStepInstance(sWFProcessDefinitionID, strWFProcessInstanceID, strEntity, strEntityID, strResourceID)
                InsWFProcessTransitionInstance(sWFProcessDefinitionID, strWFProcessInstanceID)
                InsWFEscalationInstance(strWFProcessInstanceID)
                InsWFNotificationInstance(strWFProcessInstanceID)
                InsWFSystemSurveyNotificationInstance(strWFProcessInstanceID)
                InsWFSplitInstance(strWFProcessInstanceID)
                InsWFJoinInstance(strWFProcessInstanceID)

                ' Each insert opens its own DBAccess, and this method passes no transaction to any
                ' of them.
                Return strWFProcessInstanceID

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                ' These assignments run after Return has captured the id, so the returned value is
                ' unchanged.
                strWFProcessInstanceID = Nothing
                sWFProcessDefinitionID = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Reads columns by position from the first row: 0 entity, 1 entity id, 2 state definition
        ''' id, 4 state, 5 original state, 6 from-state id, 7 a value read as Boolean, 8 transition
        ''' id. It returns a newly created instance id or an empty string, taking one of three
        ''' branches that compare the from-state id with the state definition id.
        ''' </summary>
        Private Function ProcessInstance(ByVal odataSet As DataSet, ByVal strResourceID As String, ByVal sCopy As String) As String
            Dim sStateDefId As String
            Dim sEntityId As String
            Dim sEntity As String
            Dim sState As String
            Dim sOrgState As String = String.Empty
            Dim sfromStateId As String = "{00000000-0000-0000-0000-000000000000}"
            Dim dr As DataRow
            Dim sAWFProcess As String = "{00000000-0000-0000-0000-000000000000}"
            Dim sProcessInstanceId As String = String.Empty
            Dim iNew As Integer = 0
            Dim sTransitionId As String = String.Empty
            '-- If an initial step exists
            Try
                dr = odataSet.Tables(0).Rows(0)
                sEntity = CType(dr(0), String)
                sEntityId = CType(dr(1), String)
                sStateDefId = CType(dr(2), String)
                sState = CType(dr(4), String)
                ' The transition id is read, trimmed, only when a transitionid column exists at a
                ' position after the first; column 8 is assumed to hold it.
                If odataSet.Tables(0).Columns.IndexOf("transitionid") > 0 Then
                    sTransitionId = CType(dr(8).Trim, String)
                End If

                ' sCopy must parse as a number or the conversion throws. When it is 0, the
                ' original state and from-state come from columns 5 and 6. Otherwise orgState
                ' stays empty and sfromStateId keeps its initial GUID literal, so the first branch
                ' below is taken.
                If CType(sCopy, Double) = 0 Then
                    sOrgState = CType(dr(5), String)
                    sfromStateId = CType(dr(6), String)
                End If

                '--If Start step state is null do the following
                If sfromStateId = "" Or String.Compare(sfromStateId, sAWFProcess) = 0 Then
                    '-- Add only if originalsteate is not equal to the state
                    If Not (String.Compare(sOrgState, sState, True) = 0 And sTransitionId.Length = 0) Then   '' Not transition
                        ' Reached when the from-state is blank or equals the GUID literal. No
                        ' instance is made only when the original and current states match
                        ' ignoring case and no transition id was given. For example, orgState
                        ' "Open" and state "OPEN" with no transition gives nothing, while the same
                        ' states with a transition id create an instance.
                        sProcessInstanceId = CreateWorkflowProcessInstance(sEntity, sEntityId, sStateDefId, strResourceID, iNew, sOrgState, sState)
                    End If
                    '--If Pevious state to step state is AWF enter the following
                ElseIf String.Compare(sStateDefId, sfromStateId) = 0 Then
                    '-- Add only if originalsteate is not equal to the state
                    If String.Compare(sOrgState, sState, True) <> 0 Then   '' transition
                        ' Here the row's state definition equals its from-state id. A state
                        ' change, compared ignoring case, starts an instance. Otherwise a
                        ' non-empty transition id (a path back to the same state) starts one, and
                        ' the same state with no transition does nothing.
                        sProcessInstanceId = CreateWorkflowProcessInstance(sEntity, sEntityId, sStateDefId, strResourceID, iNew, sOrgState, sState)
                    ElseIf sTransitionId.Length > 0 Then  ''Workflow To Self Path
                        sProcessInstanceId = CreateWorkflowProcessInstance(sEntity, sEntityId, sStateDefId, strResourceID, iNew, sOrgState, sState)
                    End If
                    ''If To State not AWF
                ElseIf String.Compare(sStateDefId, sfromStateId) <> 0 Then
                    '-- Cancel the existing process instance through the workflow
                    Dim collProcessInstanceId As ArrayList = New ArrayList
                    ' The from-state differs from the state definition, so every incomplete
                    ' instance of the entity is cancelled before a new one is tried. The
                    ' cancellations stand even if no definition matches afterwards.
                    collProcessInstanceId = CheckIfWorkflowInstanceExist(sEntityId)
                    If collProcessInstanceId.Count > 0 Then
                        Dim j As Integer
                        For j = 0 To collProcessInstanceId.Count - 1
                            WFCancel(CType(collProcessInstanceId(j), String), strResourceID)
                        Next
                    End If
                    collProcessInstanceId = Nothing

                    '-- If InProgress then Cancel current process.
                    ''Start a new process
                    If CType(dr(7), Boolean) Then
                        ' iNew 2 or 1 makes FindWorkflowProcessDefByState use its first query even
                        ' with a non-empty orgState. The two values are handled identically there;
                        ' only 0 selects the from-state query.
                        iNew = 2
                    Else
                        iNew = 1
                    End If
                    sProcessInstanceId = CreateWorkflowProcessInstance(sEntity, sEntityId, sStateDefId, strResourceID, iNew, sOrgState, sState)
                End If

                Return sProcessInstanceId

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                odataSet = Nothing
                dr = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the first step instance id of the given process instance, or an empty string. It
        ''' may write: when no step carries the FirstStep flag, it chooses one with no incoming
        ''' transition and sets the flag on it.
        ''' </summary>
        Private Function WFGetInitialStep(ByVal strWFProcessInstanceID As String) As String
            Dim oSQL As New System.Text.StringBuilder
            Dim sStepId As String = String.Empty
            Dim oRead As IDataReader = Nothing
            Dim oRead2 As IDataReader = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                oSQL.Append(" select ProcessStepInstanceId from WorkflowProcessStepInstance where WFProcessId=? and FirstStep=1")
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstanceID)))
                oRead2 = oDBAccess.ExecuteReader(oSQL.ToString, paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                paramList.Clear()
                ' If several steps are flagged FirstStep, the last row read wins.
                While oRead2.Read
                    sStepId = oRead2.GetGuid(0).ToString
                End While
                oRead2.Close()
                'if initial step not defined, find a step with no previous step defined
                If sStepId.Length = 0 Then
                    ' Replacing the builder's whole current text with an empty string clears it
                    ' for the next statement.
                    oSQL.Replace(oSQL.ToString(), String.Empty)
                    ' Finds from-steps of this instance's step transitions that never appear as a
                    ' ToStepId, that is, steps nothing leads into. With several candidates, the
                    ' last one read is kept.
                    oSQL.Append(" SELECT distinct wfpst.FromStepId FROM WorkflowStepTransitionInstance wfpst  WITH (NOLOCK) ")
                    oSQL.Append(" INNER JOIN WorkflowProcessStepInstance wfps  WITH (NOLOCK) ON wfps.ProcessStepInstanceId = wfpst.FromStepId ")
                    oSQL.Append(" AND wfpst.FromStepId NOT IN ( ")
                    oSQL.Append(" SELECT ToStepId from WorkflowStepTransitionInstance WHERE ToStepId=wfps.ProcessStepInstanceId) ")
                    oSQL.Append(" WHERE wfps.WFProcessId= ? ")
                    paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstanceID)))
                    oRead = oDBAccess.ExecuteReader(oSQL.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    paramList.Clear()
                    While oRead.Read
                        sStepId = oRead.GetGuid(0).ToString
                    End While
                    oRead.Close()

                    If sStepId.Length > 0 Then
                        oSQL.Replace(oSQL.ToString(), String.Empty)
                        ' After the flag is set, later calls find this step with the first query,
                        ' so the fallback search runs only while no step is flagged.
                        oSQL.Append(" Update WorkflowProcessStepInstance set FirstStep=1 where ProcessStepInstanceId=? ")
                        paramList.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(sStepId)))
                        oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                        paramList.Clear()
                    End If

                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oRead2 IsNot Nothing Then
                    If oRead2.IsClosed = False Then
                        oRead2.Close()
                    End If
                    oRead2.Dispose()
                    oRead2 = Nothing
                End If
                If oRead IsNot Nothing Then
                    If oRead.IsClosed = False Then
                        oRead.Close()
                    End If
                    oRead.Dispose()
                    oRead = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return sStepId
        End Function

        ''' <summary>
        ''' Lists instances with completed = 0 for the entity. GetGuid is used, so each wfprocessID
        ''' read must be a non-null Guid.
        ''' </summary>
        Private Function CheckIfWorkflowInstanceExist(ByVal strEntityID As String) As ArrayList
            Dim oSQL As New System.Text.StringBuilder
            Dim oFilterArray As New ArrayList
            Dim oRead As IDataReader = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                oSQL.Append(" select wfprocessID from workflowprocessinstance where completed = 0 and entityid = ? ")
                paramList.Add(New CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(strEntityID)))
                oRead = oDBAccess.ExecuteReader(oSQL.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, Me.iCommandTimeOut)
                paramList.Clear()
                While oRead.Read
                    oFilterArray.Add(oRead.GetGuid(0).ToString)
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oRead IsNot Nothing Then
                    If oRead.IsClosed = False Then
                        oRead.Close()
                    End If
                    oRead.Dispose()
                    oRead = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return oFilterArray
        End Function

        ''' <summary>
        ''' Returns the definition id from the last row read, or an empty string when nothing
        ''' matches. Both result sets of the batch are read, and a row of the second wins.
        ''' </summary>
        Private Function FindWorkflowProcessDefByEntity(ByVal strEntityID As String) As String
            Dim oSQL As New System.Text.StringBuilder
            Dim sWorkflowProcessDefID As String = String.Empty
            Dim oRead As IDataReader = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If
                With oSQL
                    .Append(" SELECT DISTINCT wfpd.WorkflowProcessDefinitionId ")
                    .Append(" FROM WorkflowProcessDefinition wfpd  WITH (NOLOCK) INNER JOIN WorkflowStateDefinition wfsd  WITH (NOLOCK)  ")
                    .Append(" ON wfpd.WorkflowStateDefinitionId = wfsd.WorkflowStateDefinitionId ")
                    .Append(" WHERE wfsd.Deleted = 0 AND wfpd.Deleted = 0 AND wfsd.Active = 1 ")
                    ' The first statement compares WorkflowStateDefinitionId with the entity id
                    ' passed in. The second finds the definitions of any instance recorded for the
                    ' entity, completed or not.
                    .Append(" AND wfpd.WorkflowStateDefinitionId = ? ")
                    .Append(" select DISTINCT wfpd.WorkflowProcessDefinitionId, wfpd.Name ")
                    .Append(" from WorkflowProcessInstance wfpi  WITH (NOLOCK) ")
                    .Append(" inner join WorkflowProcessDefinition wfpd  WITH (NOLOCK) ON wfpi.WFDefinitionProcessId = wfpd.WorkflowProcessDefinitionId ")
                    .Append(" where wfpd.Deleted = 0 and wfpi.EntityId = ? ")
                End With
                ' The same id is bound twice because the batch has two placeholders, one in each
                ' statement, in text order.
                paramList.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strEntityID)))
                paramList.Add(New CPDBParameter("@EntityId2", DbType.Guid, Utility.GetGUID(strEntityID)))
                oRead = oDBAccess.ExecuteReader(oSQL.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                paramList.Clear()
                While oRead.Read
                    sWorkflowProcessDefID = oRead.GetGuid(0).ToString
                End While
                If oRead.NextResult() Then
                    While oRead.Read
                        sWorkflowProcessDefID = oRead.GetGuid(0).ToString
                    End While
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oRead IsNot Nothing Then
                    If oRead.IsClosed = False Then
                        oRead.Close()
                    End If
                    oRead.Dispose()
                    oRead = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return sWorkflowProcessDefID
        End Function
        ''' <summary>
        ''' Returns the id of a definition in the given state definition whose transition fits the
        ''' state codes, or an empty string. Query text and parameter list are built under the same
        ''' two conditions, so the parameters follow the placeholder order. For iChanged 0, 1 or 2,
        ''' exactly one query is built.
        ''' </summary>
        Private Function FindWorkflowProcessDefByState(ByVal strStateDefID As String, ByVal strState As String, ByVal orgState As String, ByVal iChanged As Integer, Optional ByVal sEntityId As String = "") As String
            Dim oSQL As New System.Text.StringBuilder
            Dim sWorkflowProcessDefID As String = String.Empty
            Dim oDialogs As Dialogs = New Dialogs(Me.sConnString, String.Empty)
            Dim sGuid As String = String.Empty
            Dim oRead As IDataReader = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If
                With oSQL
                    ' Used without an original state, or when iChanged is 1 or 2. It matches steps
                    ' coded strState and definitions whose transition starts at that step or whose
                    ' TransitionId equals the GUID literal, and it excludes transitions equal to
                    ' that literal.
                    If (orgState = "") Or iChanged = 1 Or iChanged = 2 Then
                        .Append(" SELECT DISTINCT wfpd.WorkflowProcessDefinitionId ")
                        .Append(" FROM  WorkflowProcessDefinition wfpd  WITH (NOLOCK) INNER JOIN WorkflowStateDefinition wfsd  WITH (NOLOCK)  ")
                        .Append(" ON wfpd.WorkflowStateDefinitionId = wfsd.WorkflowStateDefinitionId AND wfsd.Deleted = 0 INNER JOIN ")
                        .Append(" WorkflowStateStep wss  WITH (NOLOCK) ON wfsd.WorkflowStateDefinitionId = wss.WorkflowStateDefinitionId AND wss.Code = ? AND  ")
                        .Append(" wss.Deleted = 0 INNER JOIN WorkflowStateTransition wst  WITH (NOLOCK) ON (wst.FromStateId = wss.StateStepId AND wfpd.TransitionId = wst.TransitionId OR ")
                        .Append(" wfpd.TransitionId = ?) AND wst.TransitionId<>? ")
                        .Append(" WHERE wfpd.Deleted = 0 AND wst.Deleted = 0 AND wss.Deleted = 0 AND wfsd.Deleted = 0 AND wfpd.WorkflowStateDefinitionId = ? ")
                    End If
                    ' Used with an original state and iChanged 0. It matches transitions ending at
                    ' the step coded strState and starting at the step coded orgState. The
                    ' trailing "or" binds to the last join's whole condition, so a definition
                    ' whose TransitionId equals the GUID literal also satisfies that join.
                    If (orgState <> "") And iChanged = 0 Then
                        .Append(" SELECT DISTINCT wfpd.WorkflowProcessDefinitionId ")
                        .Append(" FROM WorkflowProcessDefinition wfpd  WITH (NOLOCK) INNER JOIN WorkflowStateDefinition wfsd  WITH (NOLOCK)  ")
                        .Append(" ON wfpd.WorkflowStateDefinitionId = wfsd.WorkflowStateDefinitionId AND wfsd.Deleted = 0 AND wfsd.Active = 1 ")
                        .Append(" INNER JOIN  WorkflowStateStep wss  WITH (NOLOCK) ON wfsd.WorkflowStateDefinitionId =wss.WorkflowStateDefinitionId And wss.code=? and wss.deleted=0 ")
                        .Append(" INNER JOIN WorkflowStateTransition wst  WITH (NOLOCK) on wst.ToStateId=wss.StateStepId and wfpd.TransitionId=wst.TransitionId ")
                        .Append(" INNER JOIN  WorkflowStateStep wssF  WITH (NOLOCK) on wst.FromStateId=wssF.StateStepId And wssF.code=? and wssF.deleted=0 ")
                        .Append(" or wfpd.Transitionid=?")
                        .Append(" WHERE wfpd.Deleted = 0 AND wfsd.Deleted = 0 AND wss.Deleted = 0 AND wst.Deleted = 0 AND wssF.Deleted = 0 AND wfpd.WorkflowStateDefinitionId =? ")
                    End If
                End With

                ' This GUID literal is the value bound to every TransitionId placeholder in both
                ' queries.
                sGuid = "{00000000-0000-0000-0000-000000000000}"
                If sGuid.Length = 0 Then
                    sGuid = System.Guid.Empty.ToString
                End If
                ' The state code is added first because its placeholder comes first in both
                ' queries; the state definition id is added last for the same reason.
                paramList.Add(New CPDBParameter("@state", DbType.String, strState))
                If (orgState = "") Or iChanged = 1 Or iChanged = 2 Then
                    paramList.Add(New CPDBParameter("@TransitionId1", DbType.Guid, Utility.GetGUID(sGuid)))
                    paramList.Add(New CPDBParameter("@TransitionId2", DbType.Guid, Utility.GetGUID(sGuid)))
                End If
                If orgState <> "" And iChanged = 0 Then
                    paramList.Add(New CPDBParameter("@Fromstate", DbType.String, orgState))
                    paramList.Add(New CPDBParameter("@TransitionId3", DbType.Guid, Utility.GetGUID(sGuid)))
                End If


                paramList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(strStateDefID)))
                oRead = oDBAccess.ExecuteReader(oSQL.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                paramList.Clear()
                ' When several definitions match, the last row read is returned.
                While oRead.Read
                    sWorkflowProcessDefID = oRead.GetGuid(0).ToString
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oRead IsNot Nothing Then
                    If oRead.IsClosed = False Then
                        oRead.Close()
                    End If
                    oRead.Dispose()
                    oRead = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return sWorkflowProcessDefID
        End Function

        ''' <summary>
        ''' Generates the instance id in code and inserts the row with the entity name uppercased,
        ''' CreatedOn from the server's GETDATE and the resource as creator. A creation log entry is
        ''' written only after the insert succeeds. ProcessLog and DBAccess are created before the
        ''' Try, so a failure building them is not wrapped.
        ''' </summary>
        Private Function InsWFProcessInstance(ByVal strEntity As String, _
            ByVal strEntityID As String, ByVal strResourceID As String, _
            ByVal strWFProcessDefID As String) As String
            Dim oSQL As New System.Text.StringBuilder
            Dim strWFProcessInstanceID As String
            Dim useLogService As ProcessLog = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            If sConnString <> "" Then
                useLogService = New ProcessLog(sConnString, "SqlClient")
                oDBAccess = New DBAccess(sConnString, sProviderString)
            Else
                useLogService = New ProcessLog()
                oDBAccess = New DBAccess()
            End If
            Try
                With oSQL
                    .Append(" INSERT INTO WorkflowProcessInstance ")
                    .Append("     (EntityId, WFProcessId, Entity, WFDefinitionProcessId, CreatedOn, CreatedBy)  ")
                    .Append(" VALUES(?, ?, ?, ?, GETDATE(), ? ) ")
                End With
                strWFProcessInstanceID = System.Guid.NewGuid.ToString
                paramList.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strEntityID)))
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstanceID)))
                paramList.Add(New CPDBParameter("@Entity", DbType.String, strEntity.ToUpper))
                paramList.Add(New CPDBParameter("@WFDefinitionProcessId", DbType.Guid, Utility.GetGUID(strWFProcessDefID)))
                paramList.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                paramList.Clear()
                useLogService.WFCreateProcessInstanceLog(strResourceID, strWFProcessInstanceID)
                Return strWFProcessInstanceID
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Copies every non-deleted step of the definition into WorkflowProcessStepInstance for the
        ''' given instance, one INSERT per step. The entity arguments take no part in the copy.
        ''' </summary>
        Private Sub InsWFProcessStepInstance(ByVal strWorkflowProcessDefID As String, ByVal strWorkflowProcessInstanceID As String, ByVal sEntity As String, ByVal sEntityId As String, ByVal strCreateResourceID As String)
            Dim oSQL As New System.Text.StringBuilder
            Dim oDSInstance As New DataSet
            Dim oDTInstance As New DataTable
            Dim oDRRead As DataRow
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If
                With oSQL
                    .Append(" SELECT wfps.ProcessStepId, wfps.ParticipantType, wfps.StepStatus, wfps.ParticipantCode, wfps.ParticipantId, wfps.StepType, ")
                    .Append(" wfpd.WorkflowStateDefinitionId, wfps.FirstStep, wfps.Code, wfps.PreviousStepId, wfps.Name, wfps.RequiredTime ")
                    .Append(" FROM WorkflowProcessStep wfps  WITH (NOLOCK) INNER JOIN WorkflowProcessDefinition wfpd  WITH (NOLOCK) ON wfps.WFProcessId = wfpd.WorkflowProcessDefinitionId AND ")
                    .Append(" wfps.WFProcessId = wfpd.WorkflowProcessDefinitionId AND wfps.WFProcessId = wfpd.WorkflowProcessDefinitionId ")
                    .Append(" WHERE wfps.Deleted = 0 AND wfpd.Deleted = 0 AND wfpd.WorkflowProcessDefinitionId = ? ")
                End With

                paramList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Utility.GetGUID(strWorkflowProcessDefID)))

                ' The step definitions are read into memory first, and then each row is inserted
                ' separately, so a failure partway leaves the earlier rows inserted.
                oDSInstance = oDBAccess.ExecuteDataSet(oSQL.ToString(), paramList, CommandType.Text, MissingSchemaAction.Add, 0)
                paramList.Clear()
                With oSQL
                    .Replace(oSQL.ToString, String.Empty)
                    .Append(" INSERT INTO WorkflowProcessStepInstance (ProcessStepInstanceID, ProcessStepId, StepType, WFProcessId, ParticipantType, ParticipantID, ")
                    .Append("  ParticipantCode, PreviousStepId, FirstStep, StepStatus, Completed, Active, StartTime, Code, RequiredTime) ")
                    .Append(" VALUES( ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ? ,?) ")
                End With

                ' Fields are read by ordinal, so the SELECT column order above must not change: 0
                ' step id, 1 participant type, 2 status, 3 participant code, 4 participant id, 5
                ' step type, 7 first-step flag, 8 code, 9 previous step id, 11 required time.
                oDTInstance = oDSInstance.Tables(0)
                For Each oDRRead In oDTInstance.Rows
                    ' Each step instance gets a fresh id, and the parameters are added in the same
                    ' order as the INSERT's fifteen columns and placeholders.
                    Dim newID As Guid = Guid.NewGuid
                    paramList.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, newID))
                    paramList.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, oDRRead(0)))
                    paramList.Add(New CPDBParameter("@StepType", DbType.String, oDRRead(5)))
                    paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWorkflowProcessInstanceID)))
                    paramList.Add(New CPDBParameter("@ParticipantType", DbType.String, oDRRead(1)))
                    paramList.Add(New CPDBParameter("@ParticipantID", DbType.Guid, oDRRead(4)))
                    paramList.Add(New CPDBParameter("@ParticipantCode", DbType.String, oDRRead(3)))
                    ' PreviousStepId keeps the definition's step id here, whereas the escalation,
                    ' notification and split copies map definition step ids to this instance's
                    ' step instance ids.
                    paramList.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, oDRRead(9)))
                    paramList.Add(New CPDBParameter("@FirstStep", DbType.Boolean, oDRRead(7)))
                    ' A null definition status is stored as a single space, not as NULL.
                    If oDRRead.IsNull(2) Then
                        paramList.Add(New CPDBParameter("@StepStatus", DbType.String, " "))
                    Else
                        paramList.Add(New CPDBParameter("@StepStatus", DbType.String, oDRRead(2)))
                    End If
                    ' New step instances start neither completed nor active. StartTime comes from
                    ' the application's clock, not the server's GETDATE.
                    paramList.Add(New CPDBParameter("@Completed", DbType.Boolean, False))
                    paramList.Add(New CPDBParameter("@Active", DbType.Boolean, False))
                    paramList.Add(New CPDBParameter("@StartTime", DbType.Date, Date.Now))
                    paramList.Add(New CPDBParameter("@Code", DbType.String, oDRRead(8)))
                    paramList.Add(New CPDBParameter("@RequiredTime", DbType.Double, oDRRead(11)))
                    oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                    paramList.Clear()
                Next


            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                oDRRead = Nothing
                oDTInstance = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Writes one WorkflowStepTransitionInstance row for each non-deleted definition transition
        ''' leaving a step of this instance, in a single INSERT ... SELECT. Both endpoints are
        ''' expressed as this instance's step instance ids.
        ''' </summary>
        Private Sub InsWFProcessTransitionInstance(ByVal strWorkflowProcessDefID As String, ByVal strWorkflowProcessInstanceID As String)
            Dim oSQL As New System.Text.StringBuilder
            Dim oDSInstance As New DataSet
            Dim oDTInstance As New DataTable
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList


            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                '- Bugfix 27003 - Insert the wrong value for the tostepinstanceid, which is the proper
                '  field in the transaction.

                '- Create instance records for the WorkflowProcessStepTransition
                With oSQL
                    .Append(" INSERT INTO WorkflowStepTransitionInstance (Transitionid, FromStepId, ToStepId, Name, Description, ShapeCode) ")
                    .Append(" SELECT NEWID(), wfpsi.ProcessStepInstanceID, ")
                    .Append(" ( ")
                    ' The correlated subquery finds, within the same process instance, the step
                    ' instance for the definition transition's target step. It yields NULL when
                    ' none exists, and SQL Server raises an error if it matches more than one row.
                    .Append(" " & vbTab & " SELECT wfpsi_ToStep.ProcessStepInstanceID ")
                    .Append("    FROM WorkflowProcessStepInstance wfpsi_ToStep  WITH (NOLOCK)  INNER JOIN WorkflowProcessStepTransition wfpst_ToStep   WITH (NOLOCK) ")
                    .Append("    ON wfpsi_ToStep.ProcessStepId = wfpst_ToStep.ToStepId ")
                    .Append("    WHERE wfpst_ToStep.Deleted = 0 ")
                    .Append("    AND wfpsi_ToStep.WFProcessId = ? ")
                    .Append("    AND  wfpst_ToStep.FromStepId = wfpst.FromStepId ")
                    .Append("    AND  wfpst_ToStep.ToStepId = wfpst.ToStepId ")
                    .Append(" )  as ToStepID, ")
                    .Append(" wfpst.Name, wfpst.Description, wfpst.ShapeCode ")
                    .Append(" FROM WorkflowProcessInstance wfpi  WITH (NOLOCK) INNER JOIN WorkflowProcessStepInstance wfpsi  WITH (NOLOCK) ON wfpi.WFProcessId = wfpsi.WFProcessId INNER JOIN ")
                    .Append(" WorkflowProcessStepTransition wfpst  WITH (NOLOCK) ON wfpsi.ProcessStepId = wfpst.FromStepId")
                    .Append(" WHERE wfpst.Deleted = 0 AND wfpi.WFDefinitionProcessId = ? AND wfpi.WFProcessId = ? ")
                    .Append(" ORDER BY wfpi.WFDefinitionProcessId, wfpsi.ProcessStepId ")
                End With
                ' The subquery's placeholder comes first in the text, so the instance id is bound
                ' first, then the definition id and the instance id again for the outer WHERE.
                paramList.Add(New CPDBParameter("@ToStepWFProcessId", DbType.Guid, Utility.GetGUID(strWorkflowProcessInstanceID)))
                paramList.Add(New CPDBParameter("@WFDefinitionProcessId", DbType.Guid, Utility.GetGUID(strWorkflowProcessDefID)))
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWorkflowProcessInstanceID)))
                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                paramList.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Copies every non-deleted escalation of each step instance's definition step.
        ''' PreviousStepId becomes this instance's step instance for the definition's previous step,
        ''' or the GUID literal in the query when there is none. InProgress and Completed start at
        ''' 0.
        ''' </summary>
        Private Sub InsWFEscalationInstance(ByVal strWFProcessInstanceID As String)
            Dim oSQL As New System.Text.StringBuilder
            Dim oDSInstance As New DataSet
            Dim oDTInstance As New DataTable
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                '- Create instance records for the WorkflowProcessEscalation
                With oSQL
                    .Append(" INSERT INTO WorkflowEscalationInstance (ProcessStepInstanceId, EscalationId, Timer, Type, ParticipantType, ParticipantId, ParticipantCode, ")
                    .Append(" PreviousStepId, InProgress, Completed) ")
                    .Append(" SELECT wfpsi.ProcessStepInstanceID, wfe.EscalationId, wfe.Timer, wfe.Type, wfe.ParticipantType, wfe.ParticipantId, wfe.ParticipantCode, ")
                    .Append(" isnull((select processStepInstanceID from WorkflowProcessStepInstance  WITH (NOLOCK) where processStepid = wfe.PreviousStepId and wfProcessID = wfpsi.wfProcessID),'{00000000-0000-0000-0000-000000000000}') as PreviousStepId,0, 0 ")
                    .Append(" FROM WorkflowProcessStepInstance wfpsi  WITH (NOLOCK) INNER JOIN WorkflowProcessEscalation wfe  WITH (NOLOCK) ON wfpsi.ProcessStepId = wfe.ProcessStepId and wfe.Deleted=0 ")
                    .Append(" WHERE wfpsi.WFProcessId = ? ")
                End With
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstanceID)))

                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                paramList.Clear()
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Copies notifications only for steps of type EML, mapping PreviousStepId the same way as
        ''' the escalation copy and starting Completed at 0.
        ''' </summary>
        Private Sub InsWFNotificationInstance(ByVal strWFProcessInstanceID As String)
            Dim oSQL As New System.Text.StringBuilder
            Dim oDSInstance As New DataSet
            Dim oDTInstance As New DataTable
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                '- Create instance records for the WorkflowProcessNotify
                With oSQL
                    .Append(" INSERT INTO WorkflowProcessNotifyInstance (ProcessStepInstanceId, NotificationId, ParticipantType, ParticipantId, ParticipantCode, ")
                    .Append(" PreviousStepId, Completed) ")
                    .Append(" SELECT wfpsi.ProcessStepInstanceID, wfn.NotificationId, wfn.ParticipantType, wfn.ParticipantId, wfn.ParticipantCode, ")
                    .Append(" isnull((select processStepInstanceID from WorkflowProcessStepInstance  WITH (NOLOCK) where processStepid = wfn.PreviousStepId and wfProcessID = wfpsi.wfProcessID),'{00000000-0000-0000-0000-000000000000}') as PreviousStepId, 0 ")
                    .Append(" FROM WorkflowProcessStepInstance wfpsi  WITH (NOLOCK) INNER JOIN WorkflowProcessNotification wfn  WITH (NOLOCK) ON wfpsi.ProcessStepId = wfn.ProcessStepId and wfn.Deleted = 0 ")
                    .Append(" WHERE wfpsi.StepType = 'EML' AND wfpsi.WFProcessId = ? ")
                End With
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstanceID)))

                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                paramList.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Identical to the EML copy except for the SAS filter. A notification on a step of any
        ''' other type gets no row from either method.
        ''' </summary>
        Private Sub InsWFSystemSurveyNotificationInstance(ByVal strWFProcessInstanceID As String)
            Dim oSQL As New System.Text.StringBuilder
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                '- Create instance records for the WorkflowProcessNotify
                With oSQL
                    .Append(" INSERT INTO WorkflowProcessNotifyInstance (ProcessStepInstanceId, NotificationId, ParticipantType, ParticipantId, ParticipantCode, ")
                    .Append(" PreviousStepId, Completed) ")
                    .Append(" SELECT wfpsi.ProcessStepInstanceID, wfn.NotificationId, wfn.ParticipantType, wfn.ParticipantId, wfn.ParticipantCode, ")
                    .Append(" isnull((select processStepInstanceID from WorkflowProcessStepInstance  WITH (NOLOCK) where processStepid = wfn.PreviousStepId and wfProcessID = wfpsi.wfProcessID),'{00000000-0000-0000-0000-000000000000}') as PreviousStepId, 0 ")
                    .Append(" FROM WorkflowProcessStepInstance wfpsi  WITH (NOLOCK) INNER JOIN WorkflowProcessNotification wfn  WITH (NOLOCK) ON wfpsi.ProcessStepId = wfn.ProcessStepId and wfn.Deleted = 0 ")
                    .Append(" WHERE wfpsi.StepType = 'SAS' AND wfpsi.WFProcessId = ? ")
                End With
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstanceID)))

                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                paramList.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Cancels one process instance. Its still-open steps get status CAN, the instance is
        ''' marked completed, and attachments on its UPL steps are flagged deleted, with the
        ''' resource recorded as updater.
        ''' </summary>
        Private Sub WFCancel(ByVal sProcessInstanceId As String, ByVal strResourceID As String)
            Dim oStepColl As New ArrayList
            Dim oSQL As New System.Text.StringBuilder
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Dim log As ProcessLog = Nothing
            If sConnString <> "" Then
                log = New ProcessLog(Me.sConnString, "SqlClient")
                oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
            Else
                log = New ProcessLog()
                oDBAccess = New DBAccess()
            End If
            Try
                '-- Cancel all active steps.
                oStepColl = GetActiveSteps(sProcessInstanceId)
                ' The log entries and the step update run only when such steps exist. The instance
                ' is marked completed and its attachments flagged either way.
                If oStepColl.Count > 0 Then
                    log.WFCreateSetCancelProcessDefLog(strResourceID, sProcessInstanceId)
                    With oSQL
                        .Append(" UPDATE WorkflowProcessStepInstance ")
                        .Append(" SET Active = 0, Completed = 1, StepStatus = 'CAN', UpdatedBy = ?, UpdatedOn = GetDate() ")
                        ' The placeholder list comes from BuildParameters over oStepColl, and the
                        ' matching Guid parameters come from AppendParameters over the same list.
                        ' They are added after @UpdatedBy because the SET clause's placeholder
                        ' comes first.
                        .Append(" WHERE ProcessStepInstanceId IN(" & CPProviderFactory.BuildParameters(oStepColl) & ")")
                    End With
                    paramList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
                    paramList.AddRange(CPProviderFactory.AppendParameters(oStepColl, DbType.Guid, ""))
                    oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, Me.iCommandTimeOut)
                    paramList.Clear()
                    log.WFCreateSetCancelLog(strResourceID, oStepColl)
                End If

                oSQL = New System.Text.StringBuilder
                With oSQL
                    .Append(" UPDATE WorkflowProcessInstance  ")
                    .Append(" SET completed = 1  ")
                    .Append(" WHERE wfprocessid = ? ")
                End With
                paramList.Add(New CPDBParameter("@wfprocessid", DbType.Guid, Utility.GetGUID(sProcessInstanceId)))
                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, Me.iCommandTimeOut)
                paramList.Clear()

                '-- Bugfix 30389 - On Cancel delete the attachment --'

                oSQL = New System.Text.StringBuilder
                ' Attachments whose WFStepId is a UPL step of this instance are only flagged
                ' Deleted with the resource as updater; no rows are removed.
                oSQL.Append(" UPDATE KMAttachment SET Deleted = 1,updatedby=? WHERE WFStepId in ( select ProcessStepInstanceID FROM workflowprocessstepinstance  WITH (NOLOCK) WHERE wfprocessid = ? and StepType = 'UPL' )  ")
                paramList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
                paramList.Add(New CPDBParameter("@WFProcessid", DbType.Guid, Utility.GetGUID(sProcessInstanceId)))
                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, Me.iCommandTimeOut)
                paramList.Clear()

            Catch ex As Exception
                ' Unlike most methods here, the rethrow chains ex.InnerException rather than ex;
                ' the new exception keeps only ex's message.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                oSQL = Nothing
                log = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

        End Sub
        ''' <summary>
        ''' Returns the ids of step instances that are not completed or are still active. The ids
        ''' are read with GetValue and ToString rather than GetGuid, and an empty list means there
        ''' is nothing to cancel.
        ''' </summary>
        Private Function GetActiveSteps(ByVal sProcessInstanceId As String) As ArrayList
            Dim oColl As New ArrayList
            Dim sSQL As String = String.Empty
            Dim oRead As IDataReader = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                sSQL = "SELECT ProcessStepInstanceId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE WFProcessId=? and (Completed=0 or Active=1)"
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(sProcessInstanceId)))
                oRead = oDBAccess.ExecuteReader(sSQL, paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                paramList.Clear()
                While oRead.Read
                    oColl.Add(oRead.GetValue(0).ToString)
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                sSQL = Nothing
                If oRead IsNot Nothing Then
                    If oRead.IsClosed = False Then
                        oRead.Close()
                    End If
                    oRead.Dispose()
                    oRead = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return oColl
        End Function

        ''' <summary>
        ''' Copies every non-deleted split decision for this instance's step instances, each with a
        ''' new DecisionId.
        ''' </summary>
        Private Sub InsWFSplitInstance(ByVal strWFProcessInstance As String)
            Dim oSQL As New System.Text.StringBuilder
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                With oSQL
                    .Append(" INSERT INTO WorkflowProcessSplitInstance ")
                    .Append("    (DecisionId, ProcessStepInstanceId, NextStepInstanceId, DecisionType, Condition, DecisionValue, ValueDataType) ")
                    .Append(" SELECT newid(), wfpsi.ProcessStepInstanceID,  ")
                    ' The next step is resolved within the same instance. No ISNULL fallback is
                    ' used, so NextStepInstanceId is NULL when the target step has no instance.
                    .Append(" (select processStepInstanceID from WorkflowProcessStepInstance  WITH (NOLOCK) where processStepid = wfpsd.NextStepId and wfProcessID = wfpsi.wfProcessID) as NextStep, ")
                    .Append(" wfpsd.DecisionType, wfpsd.Condition, wfpsd.DecisionValue, wfpsd.ValueDataType ")
                    .Append(" FROM WorkflowProcessSplitDecision wfpsd  WITH (NOLOCK) INNER JOIN  WorkflowProcessStepInstance wfpsi  WITH (NOLOCK) ON wfpsd.ProcessStepId = wfpsi.ProcessStepId ")
                    .Append(" WHERE wfpsd.Deleted = 0 AND wfpsi.WFProcessId = ? ")
                End With
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstance)))
                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                paramList.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Copies the join type and vote value of every non-deleted join decision onto the matching
        ''' step instances of this instance.
        ''' </summary>
        Private Sub InsWFJoinInstance(ByVal strWFProcessInstance As String)
            Dim oSQL As New System.Text.StringBuilder
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                With oSQL
                    .Append(" INSERT INTO WorkflowProcessJoinInstance  (ProcessStepInstanceId, JoinType, VoteValue ) ")
                    .Append(" SELECT wfpsi.ProcessStepInstanceID, wfpjd.JoinType, wfpjd.VoteValue ")
                    .Append(" FROM WorkflowProcessStepInstance wfpsi  WITH (NOLOCK) INNER JOIN WorkflowProcessJoinDecision wfpjd  WITH (NOLOCK) ON wfpsi.ProcessStepId = wfpjd.ProcessStepId ")
                    .Append(" WHERE wfpjd.Deleted = 0 AND wfpsi.WFProcessId = ? ")
                End With
                paramList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strWFProcessInstance)))
                oDBAccess.ExecuteNonQuery(oSQL.ToString(), paramList, CommandType.Text, 0)
                paramList.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Returns 1 when the resource matches an access participant of the state, or when no
        ''' access rows are defined. It returns 0 when no participant matches, or when an SDR lookup
        ''' comes back as Nothing. Rows are checked in query order, and the first decisive row ends
        ''' the loop.
        ''' </summary>
        Private Function DisableEdit(ByVal strEntityID As String, ByVal StateDefId As String, ByVal sCode As String, ByVal strResourceID As String, Optional ByVal sType As String = "") As Integer
            Dim oSQL As New System.Text.StringBuilder
            Dim sCurState As String = String.Empty
            Dim bEdit As Integer = 0
            Dim sFromState As String = String.Empty
            Dim oDSTemp As New DataSet
            Dim oDTIn As New DataTable
            Dim oDTGroup As New DataTable
            Dim oDRRead As IDataReader = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList

            Try

                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                '-- get the WorkflowProcessDefinitionId based on the entityId and the To State from the
                '-- Transition and the enter state.
                If String.Compare(StateDefId, System.Guid.Empty.ToString) = 0 _
                 Or StateDefId = "" Then
                    ' With no state definition id, access rows come from the step where the
                    ' definition of each incomplete instance of the entity starts its transition.
                    ' Otherwise they come from the step with the given code, uppercased, in the
                    ' given state definition.
                    With oSQL
                        .Append("select a.ParticipantType, a.ParticipantCode, a.ParticipantId, sd.Entity from WorkflowStateEntityAccess a ")
                        .Append("join WorkflowStateStep s on a.StateStepId=s.StateStepId and s.deleted=0  ")
                        .Append("join WorkflowStateDefinition sd on sd.WorkflowStateDefinitionId=s.WorkflowStateDefinitionId ")
                        .Append("join workflowprocessdefinition d on d.WorkflowStateDefinitionId=s.WorkflowStateDefinitionId and d.deleted=0 ")
                        .Append("join workflowprocessinstance i on i.WFDefinitionProcessId=d.WorkflowProcessDefinitionId and i.entityid=? and i.completed=0  ")
                        .Append("join WorkflowStateTransition t on d.TransitionId=t.TransitionId and t.deleted=0 and t.FromStateId=s.StateStepId ")
                        .Append("where a.deleted=0")
                        ' When sType is given, access rows with that participant code are
                        ' excluded; its parameter is added last to match the placeholder position.
                        If sType <> "" Then
                            .Append(" and a.ParticipantCode <> ?")
                        End If
                    End With
                    paramList.Add(New CPDBParameter("@entityid", DbType.Guid, Utility.GetGUID(strEntityID)))
                    If sType <> "" Then
                        paramList.Add(New CPDBParameter("@ParticipantCode", DbType.String, sType))
                    End If
                Else
                    With oSQL
                        .Append("select a.ParticipantType, a.ParticipantCode, a.ParticipantId, sd.Entity ")
                        .Append("from WorkflowStateEntityAccess a join WorkflowStateStep s ")
                        .Append("on a.StateStepId=s.StateStepId and s.deleted=0 and s.code=? and s.workflowstatedefinitionid=? ")
                        .Append("join WorkflowStateDefinition sd on sd.WorkflowStateDefinitionId=s.WorkflowStateDefinitionId ")
                        .Append("where a.deleted=0")
                        If sType <> "" Then
                            .Append(" and a.ParticipantCode <> ?")
                        End If
                    End With
                    paramList.Add(New CPDBParameter("@code", DbType.String, sCode.ToUpper()))
                    paramList.Add(New CPDBParameter("@workflowstatedefinitionid", DbType.Guid, Utility.GetGUID(StateDefId)))
                    If sType <> "" Then
                        paramList.Add(New CPDBParameter("@ParticipantCode", DbType.String, sType))
                    End If
                End If
                ' Only the first table of the result is used; its rows drive the participant
                ' checks below.
                oDTIn = oDBAccess.ExecuteDataSet(oSQL.ToString(), paramList, CommandType.Text, MissingSchemaAction.Add, 0).Tables(0)
                paramList.Clear()
                If oDTIn.Rows.Count > 0 Then
                    Dim rowIn As DataRow
                    For Each rowIn In oDTIn.Rows
                        ' RES rows match when the participant id appears anywhere inside the
                        ' resource id, both compared in upper case. For example, ParticipantId
                        ' "ab12" matches resource "{AB12}", because the braces do not block the
                        ' substring test.
                        If rowIn("ParticipantType").ToString.ToUpper = "RES" Then
                            If InStr(strResourceID.ToUpper, rowIn("ParticipantId").ToString.ToUpper) > 0 Then
                                bEdit = 1
                                Exit For
                            Else
                                Continue For
                            End If
                        ElseIf rowIn("ParticipantType").ToString.ToUpper = "UDR" Then
                            ' UDR rows treat ParticipantId as a role id and match when
                            ' ResourceRole links the resource to it. A reader left open by Exit
                            ' For is closed in Finally, and one that finds no row is disposed
                            ' before the next iteration reuses the variable.
                            oSQL.Replace(oSQL.ToString, String.Empty)
                            oSQL.Append("select ResourceId from ResourceRole where RoleId=? and ResourceId=?")
                            paramList.Add(New CPDBParameter("@RoleId", DbType.Guid, rowIn("ParticipantId")))
                            paramList.Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(strResourceID)))
                            oDRRead = oDBAccess.ExecuteReader(oSQL.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                            paramList.Clear()

                            If oDRRead.Read Then
                                bEdit = 1
                                Exit For
                            Else
                                oDRRead.Dispose()
                            End If

                        ElseIf rowIn("ParticipantType").ToString.ToUpper = "SDR" Then
                            ' SDR rows fetch the lookup table for the row's entity and participant
                            ' code. Its first column is renamed id so the filter can compare it
                            ' with the resource id stripped of braces. If no participant
                            ' definition exists, GetSDRDefinition throws and the whole call fails.
                            oDTGroup = GetSDRValue(rowIn("Entity"), strEntityID, rowIn("ParticipantCode"))
                            If Not oDTGroup Is Nothing Then
                                oDTGroup.Columns.Item(0).ColumnName = "id"
                                If oDTGroup.Select("id ='" & strResourceID.Replace("{", "").Replace("}", "") & "'").Length > 0 Then
                                    bEdit = 1 'Read only
                                    Exit For
                                Else
                                    Continue For
                                End If
                            Else
                                ' GetSDRValue returns Nothing when the entity row was not found,
                                ' and that ends the loop with 0 even if later rows could have
                                ' matched.
                                bEdit = 0 'Edit mode
                                Exit For
                            End If
                        End If
                    Next
                Else
                    bEdit = 1 'Read only as no acces group defined
                End If

                ' Rows that exist but match nothing leave bEdit at 0. So do rows whose type is not
                ' RES, UDR or SDR, which are skipped.
                Return bEdit

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oSQL = Nothing
                If Not oDRRead Is Nothing Then
                    If oDRRead.IsClosed = False Then
                        oDRRead.Close()
                    End If
                    oDRRead.Dispose()
                    oDRRead = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Returns the first row that joins the participant definition for the entity, the
        ''' participant's LookUpStatement and the entity's SearchId column. With no such row,
        ''' Rows(0) throws, and the rethrow chains ex.InnerException, keeping only the message.
        ''' </summary>
        Private Function GetSDRDefinition(ByVal sEntity As String, ByVal sCode As String) As DataRow

            Dim sSQL As String = String.Empty
            Dim oDS As New DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Dim oDRRead As DataRow = Nothing

            Try

                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If
                sSQL = "select d.TableName,d.FieldName,d.FieldName2,p.LookUpStatement,e.SearchId from WorkflowParticipantsDefinition d join WorkflowParticipants p on p.Code=d.ParticipantCode join WorkflowEntity e on e.Entity=d.Entity where d.Entity=? and d.deleted=0 and p.Code=?"
                paramList.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                paramList.Add(New CPDBParameter("@Code", DbType.String, sCode))
                oDS = oDBAccess.ExecuteDataSet(sSQL, paramList, CommandType.Text, MissingSchemaAction.Add, Me.iCommandTimeOut)
                paramList.Clear()
                oDRRead = oDS.Tables(0).Rows(0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return oDRRead
        End Function

        ''' <summary>
        ''' Two-stage lookup. First it reads FieldName, and FieldName2 when defined, from TableName
        ''' where the SearchId column equals the entity id. Then it runs the stored LookUpStatement
        ''' with the first value as its single parameter.
        ''' </summary>
        Private Function GetSDRValue(ByVal sEntity As String, ByVal sEntityId As String, ByVal sCode As String) As DataTable
            Dim oDRRead As DataRow
            Dim sTempSQL As String = String.Empty
            Dim sSQL As String = String.Empty
            Dim oDSTemp As New DataSet
            Dim oDSValue As New DataSet
            Dim bId2 As Boolean = False
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Dim dtValue As New DataTable

            Try

                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                oDRRead = GetSDRDefinition(sEntity, sCode)
                sSQL = oDRRead("LookUpStatement")
                ' The first query's text is assembled from table and column names stored in the
                ' definition row; only the entity id is bound as a parameter.
                sTempSQL = "select " & oDRRead("FieldName")
                If oDRRead("FieldName2").GetType IsNot GetType(System.DBNull) Then
                    sTempSQL = sTempSQL & "," & oDRRead("FieldName2")
                    bId2 = True
                End If
                sTempSQL = sTempSQL & " from " & oDRRead("TableName") & " where " & oDRRead("SearchId") & "=?"
                paramList.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                oDSTemp = oDBAccess.ExecuteDataSet(sTempSQL, paramList, CommandType.Text, MissingSchemaAction.Add, Me.iCommandTimeOut)
                paramList.Clear()
                ' With no entity row, oDSValue stays the empty DataSet created above, has no
                ' tables, and Nothing is returned.
                If oDSTemp.Tables(0).Rows.Count > 0 Then
                    paramList.Add(New CPDBParameter("@Id", DbType.Guid, oDSTemp.Tables(0).Rows(0).Item(0)))
                    oDSValue = oDBAccess.ExecuteDataSet(sSQL, paramList, CommandType.Text, MissingSchemaAction.Add, Me.iCommandTimeOut)
                    paramList.Clear()
                    ' For example, when FieldName2 is defined and the lookup with the first value
                    ' returns zero rows, it reruns with the second value. When FieldName2 is
                    ' DBNull, no retry happens and the empty table is returned.
                    If oDSValue.Tables(0).Rows.Count = 0 And bId2 Then
                        oDSValue.Clear()
                        oDSValue.Dispose()
                        oDSValue = New DataSet
                        paramList.Add(New CPDBParameter("@Id", DbType.Guid, oDSTemp.Tables(0).Rows(0).Item(1)))
                        oDSValue = oDBAccess.ExecuteDataSet(sSQL, paramList, CommandType.Text, MissingSchemaAction.Add, Me.iCommandTimeOut)
                        paramList.Clear()
                    End If
                End If

                ' The returned table is the first table of oDSValue, which the Finally block
                ' disposes after this assignment.
                If oDSValue.Tables.Count > 0 Then
                    dtValue = oDSValue.Tables(0)
                Else
                    dtValue = Nothing
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If oDSTemp IsNot Nothing Then
                    oDSTemp.Dispose()
                    oDSTemp = Nothing
                End If
                If oDSValue IsNot Nothing Then
                    oDSValue.Dispose()
                    oDSValue = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return dtValue
        End Function

        ''' <summary>
        ''' Returns the StateStepId of the non-deleted step with this code in the state definition,
        ''' or an empty string when the scalar is Nothing. CreateWorkFlow skips GotoState on an
        ''' empty result.
        ''' </summary>
        Private Function GetStateId(ByVal sStateDefinitionId As String, ByVal sCode As String) As String
            Dim sSQL As String = String.Empty
            Dim oStateId As Object ' Guid
            Dim oDBAccess As DBAccess = Nothing
            Dim paramList As New ArrayList
            Dim sValue As String = String.Empty

            Try

                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If
                sSQL = "SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) WHERE Code=? AND WorkflowStateDefinitionId=? AND Deleted=0"
                paramList.Add(New CPDBParameter("@Code", DbType.String, sCode))
                paramList.Add(New CPDBParameter("@WorkflowStateDefinition", DbType.Guid, Utility.GetGUID(sStateDefinitionId)))
                oStateId = oDBAccess.ExecuteScalar(sSQL, paramList, CommandType.Text, 0)
                paramList.Clear()
                If Not oStateId Is Nothing Then
                    sValue = oStateId.ToString
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return sValue
        End Function

        ''' <summary>
        ''' Cancels rather than deletes. Each incomplete instance is cancelled in list order, and a
        ''' failure stops the loop with later instances still running. The rethrow prefixes the
        ''' method name and chains the caught exception's inner exception.
        ''' </summary>
        Private Sub DeleteWorkflow(ByVal sEntityId As String, ByVal sResourceId As String)
            Dim oStepColl As New ArrayList
            Dim i As Integer
            Try
                '--- Check if process is running
                oStepColl = CheckIfWorkflowInstanceExist(sEntityId)
                '-- Cancel the process instance.
                If oStepColl.Count > 0 Then
                    For i = 0 To oStepColl.Count - 1
                        WFCancel(CType(oStepColl(i), String), sResourceId)
                    Next
                End If

            Catch ex As Exception
                Throw New Exception("DeleteWorkflow() -- " & ex.Message, ex.InnerException)
            Finally
                oStepColl = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Counts ProjectedResourcesRequest rows whose request id is the entity id and whose
        ''' initiator is the resource. CType turns a count of 0 into False and any positive count
        ''' into True.
        ''' </summary>
        Private Function IsInitiator(ByVal strResID As String, ByVal strEntityID As String) As Boolean
            Dim sbSQL As New System.Text.StringBuilder
            Dim oObject As Object
            Dim oDBAccess As DBAccess = Nothing
            Dim oParam As ArrayList = New ArrayList
            Dim bValue As Boolean = False

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If
                sbSQL.Append(" SELECT count(1) FROM ProjectedResourcesRequest  WITH (NOLOCK) WHERE RequestId = ?  AND InitiatorId = ? ")

                oParam.Add(New CPDBParameter("@RequestId", DbType.Guid, Utility.GetGUID(strEntityID)))
                oParam.Add(New CPDBParameter("@InitiatorId", DbType.Guid, Utility.GetGUID(strResID)))
                oObject = oDBAccess.ExecuteScalar(sbSQL.ToString(), oParam, CommandType.Text, Me.iCommandTimeOut)
                If Not oObject Is Nothing Then
                    bValue = CType(oObject, Boolean)
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                sbSQL = Nothing
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return bValue
        End Function

#End Region

    End Class
End Namespace
