' Keeps one workflow step's settings in the public structStepDefinition field and moves them
' between that structure and the workflow tables. Public methods are thin wrappers that pass
' control to private WF-prefixed methods and rethrow whatever those raise. Read methods open their
' own DBAccess, run one query or stored procedure, and release it in Finally. Save methods that
' take a DBAccess run their statements through ExecuteWithTran on the caller's object and never
' call CommitTran, so the caller owns the commit; DeleteStep instead opens its own DBAccess and
' commits or rolls back itself. Callers fill the fields a save reads before calling it, GetStep
' fills the structure from the database, and the escalation, recipient and split-decision lists
' are saved entry by entry according to each entry's State of delete, update or insert.
Imports Albezo.Core
Imports System.Data
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices
Imports System.Text
Imports System.Net
Imports Albezo.CommonServices.DataAccess.CPProviderFactory

Namespace Workflow.Process

    ''' <summary>
    ''' Workflow step configuration object
    ''' </summary>
    ''' <remarks></remarks>
    Public Class StepConfiguration

        '--- The field declarations
#Region "fields"


        ''' <summary>
        ''' String codes for the kinds of step. The values of USER_DRIVEN_SURVEY_STEP and
        ''' SYSTEM_DRIVEN_SURVEY_STEP also appear as literal shape codes inside the step-status
        ''' queries further down, so a change to one of those values has to be matched there.
        ''' </summary>
        Public Const LOGIC_EXECUTION_STEP As String = "ACT"
        Public Const ACTION_STEP As String = "APP"
        Public Const STATUS_STEP As String = "COM"
        Public Const DECISION_STEP As String = "DEX"
        Public Const NOTIFICATION_STEP As String = "EML"
        Public Const COPY_PROJECT_STEP As String = "PRJ"
        Public Const TRI_STATE_APPROVAL_STEP As String = "RT"
        Public Const SYSTEM_DRIVEN_SURVEY_STEP As String = "SAS"
        Public Const USER_DRIVEN_SURVEY_STEP As String = "UAS"
        Public Const UPLOAD_STEP As String = "UPL"

        ''' <summary>
        ''' Shared state of the object. The save methods read their values from this field,
        ''' WFGetStep writes the loaded step into it, and WFSaveCopyProjectStep writes a new
        ''' SourceProjectConfigId back into it. StepDefinition is a structure, so a copy taken into
        ''' a local variable is independent of the field; edits must be made on the field itself, or
        ''' the copy assigned back, before a save sees them.
        ''' </summary>
        Public structStepDefinition As StepDefinition

        ''' <summary>
        ''' Flat holder for the settings of every kind of step. Each save method reads only its own
        ''' group: WFAddStep and WFUpdateStep the core step columns, WFSaveSurveyStep SurveyId and
        ''' the Auto values, WFSaveCopyProjectStep the Source values and ProjectPhase. A list member
        ''' must be non-Nothing before the save that walks it, because LINQ Where and For Each throw
        ''' on a Nothing source.
        ''' </summary>
        Public Structure StepDefinition
            Public WorkflowStateDefinitionId As Guid
            Public ProcessStepId As String
            Public WFProcessId As String
            Public ShapeType As String
            Public Name As String
            Public Description As String
            ''' <summary>
            ''' ParticipantType decides how ParticipantId is written. For SDR, SDR_1 or UDF its text
            ''' is uppercased into the ParticipantCode column; for RES or UDR it is converted into
            ''' the ParticipantId column; every other type stores an empty code and Guid.Empty.
            ''' </summary>
            Public ParticipantType As String
            Public ParticipantCode As String
            ''' <summary>
            ''' Kept as text and converted with GetGUID when written. WFGetStep sets it to
            ''' String.Empty when the column is null or when a new step is prepared.
            ''' </summary>
            Public PreviousStepId As String
            Public ParticipantId As String
            Public StepType As String
            Public FirstStep As Boolean
            Public ResourceId As String
            Public Deleted As Boolean
            Public Reminder As Boolean
            ''' <summary>
            ''' Nullable, and passed to the Email parameter exactly as held. WFGetStep always
            ''' assigns it from the reader, and a new step gets False.
            ''' </summary>
            Public Email As Boolean?
            Public TemplateId As String
            ''' <summary>
            ''' WFAddStep and WFUpdateStep read this with .Value, so it must hold a value before
            ''' either runs. WFGetStep sets Decimal.Zero for a new step.
            ''' </summary>
            Public RequiredTime As Decimal?
            Public Tabs As TabType
            Public StoredProcedure As String
            ''' <summary>
            ''' SplitDecisions, Recipients and EscalatedParticipants are change lists. Each entry's
            ''' State of exactly delete, update or insert chooses the statement run for it, and
            ''' entries with any other State are skipped without error.
            ''' </summary>
            Public SplitDecisions As List(Of SplitDecisionType)
            Public Recipients As List(Of Participants)
            ''' <summary>
            ''' Survey settings saved by WFSaveSurveyStep: AutoPercentComplete goes to the Responses
            ''' column, AutoNumberOfDays to WaitTime and AutoComplete to Wait.
            ''' </summary>
            Public SurveyId As Guid?
            Public AutoComplete As Boolean?
            Public AutoPercentComplete As Decimal?
            Public AutoNumberOfDays As Decimal?
            Public EscalatedParticipants As List(Of StepEscalations)
            ''' <summary>
            ''' Left without a value, this makes WFSaveCopyProjectStep insert a new configuration
            ''' row and store its id here; once a Guid is present the same call updates that row
            ''' instead.
            ''' </summary>
            Public SourceProjectConfigId As Guid?
            Public ProjectPhase As List(Of SourceProjectPhase)
            Public AllowAddPhase As Boolean?
            Public IsSourceProject As Boolean?
            Public IsSourceUDF As Boolean?
            ''' <summary>
            ''' When SourceProject has no value, WFSaveCopyProjectStep writes Guid.Empty as the
            ''' configuration's ProjectId.
            ''' </summary>
            Public SourceProject As Guid?
            Public SourceUDF As String
        End Structure

        Public Structure TabType
            Public EnableGeneralTab As Boolean
            Public CaptionGeneralTab As String
            Public EnableAssignmentTab As Boolean
            Public CaptionAssignmentTab As String
            Public EnableActionTab As Boolean
            Public CaptionActionTab As String
            Public EnableEscalationTab As Boolean
            Public CaptionEscalationTab As String
            Public EnableJoinDecisionTab As Boolean
            Public CaptionJoinDecisionTab As String
            Public EnableNotificationTab As Boolean
            Public CaptionNotificationTab As String
            Public EnableSourceTab As Boolean
            Public CaptionSourceTab As String
            Public EnableSplitDecisionTab As Boolean
            Public CaptionSplitDecisionTab As String
            Public EnableSurveyTab As Boolean
            Public CaptionSurveyTab As String
        End Structure

        ''' <summary>
        ''' One split-decision change. SplitGotoSteps is written to the NextStepId column and
        ''' DecisionValueType to ValueDataType. DecisionId picks the row for delete and update;
        ''' inserted rows get a server-generated id instead.
        ''' </summary>
        Public Structure SplitDecisionType
            Public DecisionId As Guid?
            Public DecisionType As String
            Public SplitCondition As String
            Public DecisionValue As String
            Public DecisionValueType As Integer?
            Public SplitGotoSteps As Guid?
            Public PreviousStepType As String
            Public State As String
        End Structure
        ''' <summary>
        ''' A notification recipient, or the participant nested in an escalation. PreviousStep is
        ''' written to the PreviousStepId column, and State selects delete, update or insert in the
        ''' save methods.
        ''' </summary>
        Public Structure Participants
            Public Id As Guid?
            Public ParticipantId As String
            Public ParticipantType As String
            Public ParticipantCode As String
            Public PreviousStep As String
            Public State As String
        End Structure


        Public Structure SourceProjectPhase
            Public Phase As Guid?
        End Structure

        ''' <summary>
        ''' EscalationId picks the row for delete and update. The State that drives saving sits on
        ''' the nested Participants value, not on this structure.
        ''' </summary>
        Public Structure StepEscalations
            Public EscalationId As Guid?
            Public Type As String
            Public Timer As Decimal?
            Public Participants As Participants
        End Structure

#End Region
        '--- The property accessors
#Region "properties"

#Region "Derived Properties"

        '------------------------------------------------------------
        ' Public Property:	GetConnectedTransitions
        ' Returns: Ids of the transitions connected to the step, separated by "|".
        '------------------------------------------------------------

        Public ReadOnly Property GetConnectedTransitions() As String
            Get
                ' Recomputed from the database on every read through
                ' GetConnectedTransitionsHelper; nothing is cached, so each access opens a
                ' connection.
                Return GetConnectedTransitionsHelper()
            End Get
        End Property




#End Region

#End Region

        '--- The public methods related to this object
#Region "methods"

        ''' <summary>
        '''  Retrieve the basic template object
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetTemplate() As DataTable

            ' Each public wrapper hands the work to its private WF method. Throw ex rethrows the
            ' same exception object, with its stack trace restarted at this line.
            Try

                Return WFGetTemplate()

            Catch ex As Exception

                Throw ex

            End Try

        End Function
        ''' <summary>
        '''  Retrieves list of split decision stored procedures
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSplitSP() As DataTable

            ' The returned table holds only the stored procedures matched by name in WFGetSplitSP,
            ' with no blank first row, unlike GetActionSPs and GetTemplate.
            Try

                Return WFGetSplitSP()

            Catch ex As Exception

                Throw ex

            End Try

        End Function


#Region "Step Methods"
        ''' <summary>
        ''' Needs structStepDefinition filled, with RequiredTime holding a value and ParticipantId
        ''' not Nothing. The insert joins the transaction on oDbAccess and is not committed here.
        ''' </summary>
        Public Sub AddStep(oDbAccess As DBAccess)
            Try
                WFAddStep(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Rewrites the row keyed by structStepDefinition.ProcessStepId within the caller's
        ''' transaction. ProcessStepId and WFProcessId themselves are never changed by the update.
        ''' </summary>
        Public Sub UpdateStep(oDbAccess As DBAccess)
            Try
                WFUpdateStep(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Opens its own DBAccess, retires the step and every row tied to it in one transaction,
        ''' and commits; it reads nothing from structStepDefinition.
        ''' </summary>
        Sub DeleteStep(StepId As String)
            Try
                WFDeleteStep(StepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Fills structStepDefinition from the database when ProcessStepId names a stored step, or
        ''' resets it for a new step of the current StepType; nothing is returned.
        ''' </summary>
        Sub GetStep()
            Try
                WFGetStep()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

#Region "Escalation Step Methods"
        ''' <summary>
        ''' Retires every escalation of the step outside any caller transaction, after two checks
        ''' that both run before any database work.
        ''' </summary>
        Public Sub DeleteEscalation(ByVal oToken As SecurityToken, ByVal sProcessStepId As String)

            ' Or evaluates both sides, which is harmless here because both operands are plain
            ' Nothing tests.
            If oToken Is Nothing Or sProcessStepId Is Nothing Then

                Throw New ArgumentException

            End If

            ' The resource on the token must hold the feature code checked here; otherwise the
            ' call fails before any row is touched.
            If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
                Throw New System.Exception("Albezo.Workflow.Process.StepConfiguration.DeleteEscalation() - User Does not have required feature!")
            End If
            Try
                WFDeleteEscalation(sProcessStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Applies the delete, update and insert entries of EscalatedParticipants, in that order,
        ''' on the caller's transaction.
        ''' </summary>
        Public Sub AddEscalation(oDbAccess As DBAccess)
            Try
                WFAddEscalation(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

#Region "Email Notification Methods"
        ''' <summary>
        ''' Applies the Recipients change list on the caller's transaction. Removal here only sets
        ''' Deleted, unlike escalations, which are removed with DELETE.
        ''' </summary>
        Public Sub AddEmailNotification(oDbAccess As DBAccess)
            Try
                WFAddEmailNotification(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

#Region "Execution Logic Methods"
        ''' <summary>
        ''' Stores structStepDefinition.StoredProcedure as the step's ActionSP, inserting the row on
        ''' the first save.
        ''' </summary>
        Public Sub SaveActionStep(oDbAccess As DBAccess)
            Try
                WFSaveActionStep(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' The returned table starts with a blank row ahead of the matching stored procedure names.
        ''' </summary>
        Public Function GetActionSPs() As DataTable
            Try
                Return WFGetActionSPs()
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns String.Empty when the step has no action row or its ActionSP is null.
        ''' </summary>
        Public Function GetActionStep() As String
            Try
                Return WFGetActionStep()
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Survey Step Methods"

        ''' <summary>
        ''' Updates or, on first save, inserts the step's survey settings from structStepDefinition
        ''' on the caller's transaction.
        ''' </summary>
        Public Sub SaveSurveyStep(oDbAccess As DBAccess)
            Try
                WFSaveSurveyStep(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Lists selectable surveys. When structStepDefinition.ProcessStepId is set, the survey
        ''' already tied to that step is added even if it no longer passes the normal filters.
        ''' </summary>
        Public Function GetSurveys() As DataTable
            Try
                Return WFGetSurveys()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Rows come from the step's survey settings inner-joined to Survey, so a setting whose
        ''' survey row is missing yields no row.
        ''' </summary>
        Public Function GetSurveyStep() As DataTable
            Try
                Return WFGetSurveyStep()
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' bSSLEnabled is written only when a settings row exists and its EnableSSL is not null, so
        ''' the value the caller passes in stays as the default otherwise.
        ''' </summary>
        Public Function GetEnterpriseUrl(ByRef bSSLEnabled As Boolean) As String
            Try
                Return WFGetEnterpriseUrl(bSSLEnabled)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Variant of GetKMAttachments that wraps each link in a span element. All three arguments
        ''' must be non-Nothing or ArgumentException is thrown before any query.
        ''' </summary>
        Public Function GetKMAttachments(sResourceId As String, sStepId As String, sType As String) As String
            If sResourceId Is Nothing Or sStepId Is Nothing Or sType Is Nothing Then
                Throw New ArgumentException
            End If

            Try
                Return WFGetKMAttachmentsForSM(sResourceId, sStepId, sType)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Every argument, the token included, must be non-Nothing. The HTML is built from the same
        ''' attachment rows that GetKMAttachmentsByEntity returns.
        ''' </summary>
        Public Function GetKMAttachments(oToken As SecurityToken, sResourceId As String, sStepId As String, sType As String) As String
            If oToken Is Nothing Or sResourceId Is Nothing Or sStepId Is Nothing Or sType Is Nothing Then
                Throw New ArgumentException
            End If

            Try
                Return WFGetKMAttachments(sResourceId, sStepId, sType)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns the raw attachment rows that both GetKMAttachments variants turn into HTML;
        ''' every argument must be non-Nothing.
        ''' </summary>
        Public Function GetKMAttachmentsByEntity(oToken As SecurityToken, sResourceId As String, sEntityId As String, sType As String) As DataTable
            If oToken Is Nothing Or sEntityId Is Nothing Or sResourceId Is Nothing Or sType Is Nothing Then
                Throw New ArgumentException
            End If
            Try
                Return WFGetKMAttachmentsByEntity(sResourceId, sEntityId, sType)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns a request's attachments visible to the resource: shared ones plus ones it
        ''' created, read through both resource and contact creators.
        ''' </summary>
        Public Function GetRQAttachments(oToken As SecurityToken, sResourceId As String, sReqId As String) As DataTable
            If oToken Is Nothing Or sResourceId Is Nothing Or sReqId Is Nothing Then
                Throw New ArgumentException
            End If
            Try
                Return WFGetRQAttachments(sResourceId, sReqId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Maps a shape code to its display name, or to String.Empty when no shape has that code.
        ''' </summary>
        Public Function GetStepTypeName(sCode As String) As String
            Try
                Return WFGetStepTypeName(sCode)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

#Region "Trasition methods"
        ''' <summary>
        ''' True when at least one non-deleted transition leaves the step; incoming transitions are
        ''' not counted.
        ''' </summary>
        Public Function CheckIfTransitionsExist(sStepId As String) As Boolean
            Try
                Return WFCheckIfTransitionsExist(sStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns False only for a process whose state definition is inactive and editable;
        ''' WFCheckIfProcessIsActive holds the full set of outcomes.
        ''' </summary>
        Public Function CheckIfProcessIsActive(sProcessId As String) As Boolean
            Try
                Return WFCheckIfProcessIsActive(sProcessId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Step Methods"
        ''' <summary>
        ''' Returns the ancestors of the step, back to the process's first step, as a quoted,
        ''' comma-separated list of uppercased ids.
        ''' </summary>
        Public Function GetAllPreviousSteps(sStepId As String) As String
            Try
                Return WFGetAllPreviousSteps(sStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Direct predecessors only, through non-deleted transitions; predecessors of type STP and
        ''' deleted steps are left out.
        ''' </summary>
        Public Function GetPreviousSteps(sStepId As String) As DataTable
            Try
                Return WFGetPreviousSteps(sStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Direct successors ordered by name, with a blank first row whose id is Guid.Empty.
        ''' </summary>
        Public Function GetNextSteps(sStepId As String) As DataTable
            Try
                Return WFGetNextSteps(sStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Join Decision Methods"

        ''' <summary>
        ''' sJoin, together with whether a join row already exists, decides between retiring,
        ''' reviving and updating, inserting, or doing nothing.
        ''' </summary>
        Public Sub SaveJoinDecision(oDbAccess As DBAccess, sJoin As String, iVoteValue As Integer?, sProcessStepId As String)
            Try
                WFSaveJoinDecision(oDbAccess, sJoin, iVoteValue, sProcessStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

#Region "Split Decision Methods"

        ''' <summary>
        ''' Applies the SplitDecisions change list on the caller's transaction, with ProcessStepId
        ''' and ResourceId taken from structStepDefinition.
        ''' </summary>
        Public Sub SaveSplitDecision(oDbAccess As DBAccess)
            Try
                WFSaveSplitDecision(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Non-deleted split decisions of the step, each with the name of the step it routes to.
        ''' </summary>
        Public Function GetSplitDecision(sStepId As String) As DataTable
            Try
                Return WFGetSplitDecision(sStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Join Decision Methods"

        ''' <summary>
        ''' bDeleted True limits the result to rows with deleted=0; False returns every row of the
        ''' step, retired or not.
        ''' </summary>
        Public Function GetJoinDecision(sStepId As String, bDeleted As Boolean) As DataTable
            Try
                Return WFGetJoinDecision(sStepId, bDeleted)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Step State Methods"
        ''' <summary>
        ''' sShapeCode must be non-Nothing, because it is uppercased before the query.
        ''' </summary>
        Public Function GetCurrentStepStatuses(sShapeCode As String) As DataTable
            Try
                Return WFGetCurrentStepStatuses(sShapeCode)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' When the step has no predecessors the result is a new DataTable with no columns, so
        ''' callers should test Rows.Count rather than column names.
        ''' </summary>
        Public Function GetPreviousStepStatuses(sStepId As String) As DataTable
            Try
                Return WFGetPreviousStepStatuses(sStepId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Copy Project Methods"
        Public Function GetProjectUDFs(sEntity As String) As DataTable
            ' In Visual Basic, comparing Nothing with = String.Empty gives True, so a Nothing
            ' entity is rejected here as well as an empty one.
            If sEntity = String.Empty Then
                Throw New ArgumentException
            End If

            Try
                Return WFGetProjectUDFs(sEntity)

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Distinct project phase codes and descriptions, as id and name columns, for every phase
        ''' not marked deleted.
        ''' </summary>
        Public Function GetProjectPhase() As DataTable
            Try
                Return WFGetProjectPhase()

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Reads the copy-project configuration rows of structStepDefinition.ProcessStepId,
        ''' including rows marked deleted, since the query has no Deleted filter on them.
        ''' </summary>
        Public Function GetCopyProjectStep() As DataTable
            Try
                Return WFGetCopyProjectStep()
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' bWantAllDeleted True includes phase rows marked deleted; False returns only live ones.
        ''' </summary>
        Public Function GetCopyProjectPhases(bWantAllDeleted As Boolean) As DataTable
            Try
                Return WFGetCopyProjectPhases(bWantAllDeleted)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Whether SourceProjectConfigId has a value chooses between inserting a new configuration
        ''' and updating the existing one.
        ''' </summary>
        Public Sub SaveCopyProjectStep(oDbAccess As DBAccess)
            Try
                WFSaveCopyProjectStep(oDbAccess)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

#End Region

        '--- The private methods used by this object
#Region "private methods"
        ''' <summary>
        ''' Retrieve the data for the step object
        ''' </summary>
        ''' <returns>DataTable or throws an exception</returns>
        ''' <remarks></remarks>
        Private Function WFGetTemplate() As DataTable

            ' Reads enabled, non-deleted e-mail templates that have no entity, ordered by name,
            ' and puts a blank row in front of them.
            Dim sSql As String
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim dr As DataRow
            Dim objAcc As DBAccess = Nothing

            Try
                objAcc = New DBAccess

                ' WITH (NOLOCK) lets SQL Server read without waiting on locks, so rows from
                ' uncommitted transactions can appear in the result.
                sSql = "Select name, emailid, subject, body from Email " & _
                " WITH (NOLOCK) where deleted=0 and enabled=1 and entity is null" & _
                " order by name"

                ds = objAcc.ExecuteDataSet(sSql.ToString(), Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

                dt = ds.Tables(0)
                ' The placeholder row goes in at index 0 so the list opens with an empty choice.
                ' Its values follow the SELECT's column order: empty name, Guid.Empty as emailid,
                ' empty subject and body.
                dr = dt.NewRow()
                dr(0) = ""
                dr(1) = Guid.Empty
                dr(2) = ""
                dr(3) = ""

                dt.Rows.InsertAt(dr, 0)

                Return dt
            Catch ex As Exception
                ' The new exception copies the message and inner exception of the caught one, not
                ' the caught exception itself, so its type and stack trace are not carried over.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If Not objAcc Is Nothing Then
                    objAcc.ReleaseObjects()
                    objAcc = Nothing
                End If

            End Try

        End Function

        ''' <summary>
        ''' Lists stored procedures whose names begin with WFSPLIT, giving each name both as display
        ''' text and as value.
        ''' </summary>
        Private Function WFGetSplitSP() As DataTable

            Dim sSql As String
            Dim ds As New DataSet

            Dim objAcc As DBAccess = Nothing

            Try
                objAcc = New DBAccess
                ' In SQL Server, sysobjects rows with xtype 'P' are stored procedures; upper()
                ' lets the prefix match whatever the case of the name.
                sSql = "Select name,name as value from sysobjects " & _
                " WITH (NOLOCK) where xtype='P' and upper(name) like 'WFSPLIT%' order by name"

                ds = objAcc.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try

            ' Read after Finally has released objAcc; a failed query has already thrown, so ds
            ' holds a result whenever this line runs.
            Return ds.Tables(0)

        End Function
#Region "Step Methods"
        ''' <summary>
        ''' Inserts one WorkflowProcessStep row from structStepDefinition on the caller's
        ''' transaction, stamped with the server time and Deleted 0.
        ''' </summary>
        Private Sub WFAddStep(oDbAccess As DBAccess)
            Dim sSQL As String = String.Empty
            Dim alParamValues As New ArrayList
            Try
                'inserting Process Step
                sSQL = "INSERT INTO WorkflowProcessStep" & _
                       "(ProcessStepId, WFProcessId, Name, Description, ParticipantType, " & _
                       "PreviousStepId, ParticipantCode, ParticipantId, StepType, FirstStep, Reminder, " & _
                       "Email, TemplateId, RequiredTime, CreatedBy, CreatedOn, Deleted)" & _
                       "VALUES(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, GetDate(), 0)"
                ' The statement uses ? placeholders, so the parameters are added in exactly the
                ' order of the column list; a new column needs its parameter at the same position.
                With structStepDefinition

                    alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(.ProcessStepId)))
                    alParamValues.Add(New CPDBParameter("@WFProcessId", DbType.Guid, GetGUID(.WFProcessId)))
                    alParamValues.Add(New CPDBParameter("@Name", DbType.String, .Name))
                    alParamValues.Add(New CPDBParameter("@Description", DbType.String, .Description))
                    alParamValues.Add(New CPDBParameter("@ParticipantType", DbType.String, .ParticipantType))
                    alParamValues.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, GetGUID(.PreviousStepId)))
                    ' IIf evaluates both branches before choosing, so ParticipantId.ToUpper() runs
                    ' for every ParticipantType and ParticipantId must not be Nothing. Example:
                    ' type UDF with ParticipantId ab12 stores ParticipantCode AB12 and, through
                    ' the next line, ParticipantId Guid.Empty.
                    alParamValues.Add(New CPDBParameter("@ParticipantCode", DbType.String, IIf(.ParticipantType = "SDR" OrElse .ParticipantType = "SDR_1" OrElse .ParticipantType = "UDF", .ParticipantId.ToUpper(), String.Empty)))
                    ' Only the RES and UDR types store an id here; every other type stores
                    ' Guid.Empty, so a step carries a code or an id but not both.
                    alParamValues.Add(New CPDBParameter("@ParticipantId", DbType.Guid, IIf(.ParticipantType = "RES" Or .ParticipantType = "UDR", GetGUID(.ParticipantId), System.Guid.Empty)))
                    alParamValues.Add(New CPDBParameter("@StepType", DbType.String, .StepType))
                    alParamValues.Add(New CPDBParameter("@FirstStep", DbType.Boolean, .FirstStep))
                    alParamValues.Add(New CPDBParameter("@Reminder", DbType.Boolean, .Reminder))
                    alParamValues.Add(New CPDBParameter("@Email", DbType.Boolean, .Email))
                    alParamValues.Add(New CPDBParameter("@TemplateId", DbType.Guid, GetGUID(.TemplateId)))
                    ' RequiredTime.Value throws InvalidOperationException when RequiredTime has no
                    ' value; the Decimal is sent as a Double.
                    alParamValues.Add(New CPDBParameter("@RequiredTime", DbType.Double, Convert.ToDouble(.RequiredTime.Value)))
                    alParamValues.Add(New CPDBParameter("@CreatedBy", DbType.Guid, GetGUID(.ResourceId)))

                    ' The insert runs on the caller's transaction; commit or rollback is left to
                    ' whoever owns oDbAccess.
                    oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)
                    alParamValues.Clear()
                End With
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites the core columns of the step keyed by structStepDefinition.ProcessStepId, with
        ''' the same participant rules as WFAddStep, and stamps UpdatedBy and UpdatedOn.
        ''' </summary>
        Private Sub WFUpdateStep(oDbAccess As DBAccess)
            Dim sSQL As String = String.Empty
            Dim alParamValues As New ArrayList
            Try
                'updating Process Step
                sSQL = "UPDATE WorkflowProcessStep SET Name=@Name, Description=@Description, ParticipantType=@ParticipantType," & _
                    " PreviousStepId=@PreviousStepId, ParticipantCode=@ParticipantCode, ParticipantId=@ParticipantId, " & _
                    " StepType=@StepType, FirstStep=@FirstStep, Reminder=@Reminder, Email=@Email, TemplateId=@TemplateId, RequiredTime=@RequiredTime, Updatedby=@UpdatedBy, UpdatedOn=GetDate()" & _
                    " WHERE ProcessStepId=@ProcessStepId "

                ' This statement uses @ names; the parameter list still follows the SET order and
                ' ends with the key.
                With structStepDefinition
                    alParamValues.Add(New CPDBParameter("@Name", DbType.String, .Name))
                    alParamValues.Add(New CPDBParameter("@Description", DbType.String, .Description))
                    alParamValues.Add(New CPDBParameter("@ParticipantType", DbType.String, .ParticipantType))
                    alParamValues.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, GetGUID(.PreviousStepId)))
                    ' IIf evaluates both branches here too, so ParticipantId must be non-Nothing
                    ' for every participant type.
                    alParamValues.Add(New CPDBParameter("@ParticipantCode", DbType.String, IIf(.ParticipantType = "SDR" OrElse .ParticipantType = "SDR_1" OrElse .ParticipantType = "UDF", .ParticipantId.ToUpper(), String.Empty)))
                    alParamValues.Add(New CPDBParameter("@ParticipantId", DbType.Guid, IIf(.ParticipantType = "RES" OrElse .ParticipantType = "UDR", GetGUID(.ParticipantId), System.Guid.Empty)))
                    alParamValues.Add(New CPDBParameter("@StepType", DbType.String, .StepType))
                    alParamValues.Add(New CPDBParameter("@FirstStep", DbType.Boolean, .FirstStep))
                    alParamValues.Add(New CPDBParameter("@Reminder", DbType.Boolean, .Reminder))
                    alParamValues.Add(New CPDBParameter("@Email", DbType.Boolean, .Email))
                    alParamValues.Add(New CPDBParameter("@TemplateId", DbType.Guid, GetGUID(.TemplateId)))
                    ' Like the insert, this needs RequiredTime to hold a value; .Value throws
                    ' otherwise.
                    alParamValues.Add(New CPDBParameter("@RequiredTime", DbType.Double, Convert.ToDouble(.RequiredTime.Value)))
                    alParamValues.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(.ResourceId)))
                    alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(.ProcessStepId)))

                    oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)
                    alParamValues.Clear()

                End With
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

        ''' <summary>
        ''' Retires the step and everything tied to it in one transaction on its own DBAccess. Rows
        ''' that merely point back to the step are kept and repointed to Guid.Empty instead of being
        ''' retired.
        ''' </summary>
        Private Sub WFDeleteStep(StepId As String)
            Dim sSQL As String = String.Empty
            Dim oDbAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList
            Try
                oDbAccess = New DBAccess

                ' Passing oDbAccess makes the escalation update part of this transaction instead
                ' of running on a separate connection.
                WFDeleteEscalation(StepId, oDbAccess)

                ' Escalations that named this step as their previous step are repointed to
                ' Guid.Empty. The placeholders are positional, so the new value is added before
                ' the old id; the parameter names play no part in the binding.
                sSQL = "UPDATE WorkflowProcessEscalation SET PreviousStepId=? WHERE PreviousStepId=? "

                alParamValues.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, System.Guid.Empty))
                alParamValues.Add(New CPDBParameter("@OldPreviousStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' Notifications owned by the step are retired by flag, not removed.
                sSQL = "UPDATE WorkflowProcessNotification SET Deleted=1 WHERE ProcessStepId=? "

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' Notifications of other steps that named this step as their previous step are
                ' repointed to Guid.Empty, in the same new-then-old order.
                sSQL = "UPDATE WorkflowProcessNotification SET PreviousStepId=? WHERE PreviousStepId=? "

                alParamValues.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, System.Guid.Empty))
                alParamValues.Add(New CPDBParameter("@OldPreviousStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' The step's join decision, action step and survey rows are each retired by flag
                ' in the next three statements.
                sSQL = "UPDATE WorkflowProcessJoinDecision SET Deleted=1 WHERE ProcessStepId=? "

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                sSQL = "UPDATE WorkflowProcessActionStep SET Deleted=1 WHERE ProcessStepId=? "

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                sSQL = "UPDATE WorkflowProcessStepSurvey SET Deleted=1 WHERE ProcessStepId=? "

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' Transitions touching the step in either direction are retired; the same id is
                ' bound twice, once for each placeholder.
                sSQL = "UPDATE WorkflowProcessStepTransition SET Deleted=1 WHERE FromStepId=? or ToStepId=?"
                alParamValues.Add(New CPDBParameter("@FromStepId", DbType.Guid, GetGUID(StepId)))
                alParamValues.Add(New CPDBParameter("@ToStepId", DbType.Guid, GetGUID(StepId)))
                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' Split decisions owned by the step and split decisions of other steps that route
                ' to it are both retired.
                sSQL = "UPDATE WorkflowProcessSplitDecision SET Deleted=1 WHERE ProcessStepId=? or NextStepId=?"
                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))
                alParamValues.Add(New CPDBParameter("@NextStepId", DbType.Guid, GetGUID(StepId)))
                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' Must run before the configuration is retired below: its join only matches
                ' configurations with c.Deleted=0, so swapping the two statements would leave
                ' these phase rows live.
                sSQL = "UPDATE WorkflowProcessStepPrjPhase SET Deleted=1 from WorkflowProcessStepPrjPhase p" & _
                " inner join WorkflowProcessStepPrjConfig c on c.ProcessStepPrjConfigId=p.ProcessStepPrjConfigId" & _
                " and c.Deleted=0 and  c.ProcessStepId =? "
                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))
                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                sSQL = "UPDATE WorkflowProcessStepPrjConfig SET Deleted=1 WHERE ProcessStepId=? "

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' Layout rows are the only ones removed with DELETE in this method; every other
                ' table keeps its rows with Deleted=1.
                sSQL = "DELETE WorkflowShapeLayout WHERE ShapeId=? "

                alParamValues.Add(New CPDBParameter("@ShapeId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

                ' The step row itself is retired only after everything that depends on it has been
                ' handled.
                sSQL = "UPDATE WorkflowProcessStep SET Deleted=1 WHERE ProcessStepId=? "
                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(StepId)))
                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)
                alParamValues.Clear()

                ' Steps whose PreviousStepId named this step now hold Guid.Empty, again binding
                ' the new value first and the old id second.
                sSQL = "UPDATE WorkflowProcessStep SET PreviousStepId=? WHERE PreviousStepId=? "

                alParamValues.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, System.Guid.Empty))
                alParamValues.Add(New CPDBParameter("@OldPreviousStepId", DbType.Guid, GetGUID(StepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)
                alParamValues.Clear()

                ' Nothing is committed until every statement above has succeeded; any failure
                ' jumps to the rollback below.
                oDbAccess.CommitTran()

            Catch ex As Exception
                ' RollbackTran undoes the statements already run on this DBAccess before the
                ' exception is rethrown.
                oDbAccess.RollbackTran()
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If Not oDbAccess Is Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Loads one step by ProcessStepId into structStepDefinition, or, for a new step, looks up
        ''' only the shape name of StepType and resets the editable fields.
        ''' </summary>
        Private Sub WFGetStep()
            Dim sSQL As New System.Text.StringBuilder(512)
            Dim dOutputReader As IDataReader = Nothing
            Dim oDbAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList
            Try
                oDbAccess = New DBAccess

                ' String.Equals compares ordinally and case-sensitively, so only text identical to
                ' Guid.Empty.ToString() selects the new-step branch.
                If String.Equals(structStepDefinition.ProcessStepId, System.Guid.Empty.ToString()) = False Then
                    'retrieving Process Step
                    With sSQL
                        .Append("SELECT w.ProcessStepId,                                                                               ")
                        .Append("    w.WFProcessId,                                                                                    ")
                        .Append("    w.Name,                                                                                           ")
                        .Append("    w.Description,                                                                                    ")
                        .Append("    w.ParticipantType,                                                                                ")
                        .Append("    w.PreviousStepId,                                                                                 ")
                        .Append("    w.ParticipantCode,                                                                                ")
                        .Append("    w.ParticipantId,                                                                                  ")
                        .Append("    w.StepType,                                                                                       ")
                        .Append("    w.FirstStep,                                                                                      ")
                        .Append("    w.Reminder,                                                                                       ")
                        .Append("    w.Email,                                                                                          ")
                        .Append("    w.TemplateId,                                                                                     ")
                        .Append("    w.RequiredTime,                                                                                   ")
                        .Append("    w.Deleted,                                                                                        ")
                        .Append("    ws.Name as ShapeType,                                                                             ")
                        .Append("	 wd.WorkflowStateDefinitionId                                                                      ")
                        .Append("From   WorkflowProcessStep w WITH (NOLOCK)                                                            ")
                        ' Both joins are inner, so a step whose StepType has no WorkflowShapes
                        ' row, or whose process definition is missing, reads no row and leaves
                        ' structStepDefinition unchanged.
                        .Append("INNER JOIN WorkflowShapes ws WITH (NOLOCK) ON ws.Code=w.StepType                                      ")
                        .Append("INNER JOIN WorkflowProcessDefinition wd WITH (NOLOCK) ON w.WFProcessId=wd.WorkflowProcessDefinitionId ")
                        .Append("WHERE  ProcessStepId = @ProcessStepId                                                                 ")

                    End With

                    alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))

                    ' CommandBehavior.CloseConnection makes closing the reader also close its
                    ' connection.
                    dOutputReader = oDbAccess.ExecuteReader(sSQL.ToString(), alParamValues, CommandType.Text, CommandBehavior.CloseConnection, 0)

                    alParamValues.Clear()

                    ' Only the first row is read; when no row comes back, structStepDefinition
                    ' keeps every value it had.
                    If dOutputReader.Read() Then

                        With structStepDefinition
                            .ProcessStepId = dOutputReader.Item("ProcessStepId").ToString()
                            .WFProcessId = dOutputReader.Item("WFProcessId").ToString()
                            .Name = dOutputReader.Item("Name")

                            ' The ordinals 3 to 8 in these null checks must match the SELECT
                            ' order, Description being column 3 and StepType column 8; moving a
                            ' column in the SELECT breaks them.
                            If Not dOutputReader.IsDBNull(3) Then
                                .Description = Trim(dOutputReader.Item("Description"))
                            Else
                                .Description = String.Empty
                            End If

                            If Not dOutputReader.IsDBNull(4) Then
                                .ParticipantType = dOutputReader.Item("ParticipantType")
                            Else
                                .ParticipantType = String.Empty
                            End If

                            If Not dOutputReader.IsDBNull(5) Then
                                .PreviousStepId = dOutputReader.Item("PreviousStepId").ToString()
                            Else
                                .PreviousStepId = String.Empty
                            End If

                            If Not dOutputReader.IsDBNull(6) Then
                                .ParticipantCode = dOutputReader.Item("ParticipantCode")
                            Else
                                .ParticipantCode = String.Empty
                            End If

                            If Not dOutputReader.IsDBNull(7) Then
                                .ParticipantId = dOutputReader.Item("ParticipantId").ToString()
                            Else
                                .ParticipantId = String.Empty
                            End If

                            If Not dOutputReader.IsDBNull(8) Then
                                .StepType = dOutputReader.Item("StepType")
                            Else
                                .StepType = String.Empty
                            End If

                            ' These columns are assigned without null checks, so a null in
                            ' FirstStep, Reminder, Email, RequiredTime, Deleted or
                            ' WorkflowStateDefinitionId fails the conversion. TemplateId and
                            ' ShapeType go through ToString, which turns a null into String.Empty.
                            .FirstStep = dOutputReader.Item("FirstStep")
                            .Reminder = dOutputReader.Item("Reminder")
                            .Email = dOutputReader.Item("Email")
                            .TemplateId = dOutputReader.Item("TemplateId").ToString()
                            .RequiredTime = dOutputReader.Item("RequiredTime")
                            .Deleted = dOutputReader.Item("Deleted")
                            .ShapeType = dOutputReader.Item("ShapeType").ToString()
                            .WorkflowStateDefinitionId = dOutputReader.Item("WorkflowStateDefinitionId")

                        End With
                    End If
                Else
                    ' New step: only the shape name of StepType is looked up. The StringBuilder is
                    ' still empty here because the other branch did not run.
                    sSQL.Append("SELECT Name FROM WorkflowShapes WHERE code=@Code")
                    alParamValues.Add(New CPDBParameter("@Code", DbType.String, structStepDefinition.StepType))
                    Dim dOutput As Object = oDbAccess.ExecuteScalar(sSQL.ToString(), alParamValues, CommandType.Text, 0)

                    With structStepDefinition
                        ' ExecuteScalar gives Nothing when no shape matches, and ShapeType then
                        ' keeps its earlier value.
                        If Not dOutput Is Nothing Then
                            .ShapeType = dOutput.ToString()
                        End If

                        ' Editable fields are reset to empty defaults; ProcessStepId, WFProcessId,
                        ' StepType, ResourceId and the child lists are left as they were.
                        .Name = String.Empty
                        .Description = String.Empty
                        .ParticipantType = String.Empty
                        .PreviousStepId = String.Empty
                        .ParticipantCode = String.Empty
                        .ParticipantId = String.Empty
                        .FirstStep = False
                        .Reminder = False
                        .Email = False
                        .TemplateId = String.Empty
                        .RequiredTime = Decimal.Zero
                        .Deleted = False

                    End With

                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader is closed, and with it its connection, before the DBAccess is
                ' released.
                If Not dOutputReader Is Nothing Then
                    If Not dOutputReader.IsClosed Then
                        dOutputReader.Close()
                    End If

                    dOutputReader.Dispose()
                    dOutputReader = Nothing
                End If
                If Not oDbAccess Is Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try
        End Sub
#End Region

#Region "Escalation Step Methods"

        ''' <summary>
        ''' Retires every escalation of a step, either on its own connection or inside a caller's
        ''' transaction when oDbAccess is passed.
        ''' </summary>
        Private Sub WFDeleteEscalation(sProcessStepId As String, Optional oDbAccess As DBAccess = Nothing)
            Dim sSQL As String = String.Empty
            ' Records whether the DBAccess is created here, so Finally releases only a DBAccess
            ' this method owns and leaves a caller's one open for the rest of its transaction.
            Dim bOwnAccess As Boolean = oDbAccess Is Nothing
            Dim alParamValues As New ArrayList

            Try
                sSQL = "UPDATE WorkflowProcessEscalation SET Deleted=1 WHERE ProcessStepId=? "
                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(sProcessStepId)))

                ' Without a caller the update runs alone through ExecuteNonQuery; with a caller it
                ' joins that caller's transaction through ExecuteWithTran.
                If oDbAccess Is Nothing Then
                    oDbAccess = New DBAccess
                    oDbAccess.ExecuteNonQuery(sSQL.ToString(), alParamValues, CommandType.Text, 0)
                Else
                    oDbAccess.ExecuteWithTran(sSQL.ToString(), alParamValues, CommandType.Text, 0)
                End If
                alParamValues.Clear()
            Catch ex As Exception
                ' RollbackTran is called however oDbAccess was obtained, so a caller's transaction
                ' is rolled back here before the exception reaches that caller.
                oDbAccess.RollbackTran()
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If bOwnAccess AndAlso Not oDbAccess Is Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Applies EscalatedParticipants by the State of each entry's Participants: deletes first,
        ''' then updates, then inserts, all on the caller's transaction. EscalatedParticipants must
        ''' be non-Nothing.
        ''' </summary>
        Private Sub WFAddEscalation(oDbAccess As DBAccess)
            Dim oSql As New StringBuilder(256)
            Dim alParamValues As New ArrayList
            Try
                'This is a temporary fix for not returning all escalations through the GUI, specifically ones that have timers = 1 hour (=3600 seconds)
                'due to these items matching the timer after being unchecked for one second within the datasource WFGETESCALATIONS. Removal from current datasource
                'would require a ton of structural changes to the delete/update/insert queries that follow as the gdCurrent and deDefault WERE the datasource
                oSql.Append("DELETE WorkflowProcessEscalation WHERE EscalationId=@EscalationId ")
                ' Escalations are removed with a hard DELETE, not a Deleted flag, so a removed id
                ' cannot later be revived by an update.
                For Each deDelete In structStepDefinition.EscalatedParticipants.Where(Function(item) item.Participants.State = "delete")
                    alParamValues.Clear()
                    alParamValues.Add(New CPDBParameter("@EscalationId", DbType.Guid, deDelete.EscalationId))
                    oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                Next

                With oSql
                    .Clear()
                    .Append("UPDATE WorkflowProcessEscalation           ")
                    .Append("SET    [Type] = @Type,                     ")
                    .Append("       ParticipantType = @ParticipantType, ")
                    .Append("       ParticipantCode = @ParticipantCode, ")
                    .Append("       ParticipantId = @ParticipantId,     ")
                    .Append("       Timer = @Timer,                     ")
                    .Append("       PreviousStepId = @PreviousStepId,   ")
                    .Append("       UpdatedOn = GetDate(),              ")
                    .Append("       UpdatedBy = @UpdatedBy              ")
                    .Append("WHERE  EscalationId = @EscalationId        ")

                End With

                With alParamValues
                    ' Each update rewrites every listed column from the entry, including
                    ' PreviousStepId from Participants.PreviousStep, and stamps UpdatedBy with
                    ' structStepDefinition.ResourceId.
                    For Each deEscalation In structStepDefinition.EscalatedParticipants.Where(Function(item) item.Participants.State = "update")
                        .Clear()

                        .Add(New CPDBParameter("@ParticipantType", DbType.String, deEscalation.Participants.ParticipantType))
                        .Add(New CPDBParameter("@Type", DbType.String, deEscalation.Type))
                        .Add(New CPDBParameter("@ParticipantCode", DbType.String, deEscalation.Participants.ParticipantCode))
                        .Add(New CPDBParameter("@ParticipantId", DbType.Guid, GetGUID(deEscalation.Participants.ParticipantId)))
                        .Add(New CPDBParameter("@Timer", DbType.Decimal, deEscalation.Timer))
                        .Add(New CPDBParameter("@PreviousStepId", DbType.Guid, GetGUID(deEscalation.Participants.PreviousStep)))
                        .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))
                        .Add(New CPDBParameter("@EscalationId", DbType.Guid, deEscalation.EscalationId))

                        oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)

                    Next
                End With

                With oSql
                    .Clear()
                    .Append("INSERT INTO WorkflowProcessEscalation ")
                    .Append("           (EscalationId,             ")
                    .Append("            ProcessStepId,            ")
                    .Append("            [Type],                   ")
                    .Append("            ParticipantType,          ")
                    .Append("            ParticipantCode,          ")
                    .Append("            ParticipantId,            ")
                    .Append("            Timer,                    ")
                    .Append("            PreviousStepId)           ")
                    ' The new row's EscalationId comes from newId() on the server, so the entry's
                    ' own EscalationId is not what gets stored.
                    .Append("VALUES     (newId(),                  ")
                    .Append("            @ProcessStepId,           ")
                    .Append("            @Type,                    ")
                    .Append("            @ParticipantType,         ")
                    .Append("            @ParticipantCode,         ")
                    .Append("            @ParticipantId,           ")
                    .Append("            @Timer,                   ")
                    .Append("            @PreviousStepId)          ")
                End With

                For Each deEscalation In structStepDefinition.EscalatedParticipants.Where(Function(item) item.Participants.State = "insert")
                    With alParamValues
                        .Clear()
                        .Add(New CPDBParameter("@EscalationId", DbType.Guid, deEscalation.EscalationId))
                        ' Every inserted escalation is tied to structStepDefinition.ProcessStepId;
                        ' the entries carry no step id of their own.
                        .Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                        .Add(New CPDBParameter("@Type", DbType.String, deEscalation.Type))
                        .Add(New CPDBParameter("@ParticipantType", DbType.String, deEscalation.Participants.ParticipantType))
                        .Add(New CPDBParameter("@ParticipantCode", DbType.String, deEscalation.Participants.ParticipantCode))
                        .Add(New CPDBParameter("@ParticipantId", DbType.Guid, GetGUID(deEscalation.Participants.ParticipantId)))
                        .Add(New CPDBParameter("@Timer", DbType.Decimal, deEscalation.Timer))
                        .Add(New CPDBParameter("@PreviousStepId", DbType.Guid, GetGUID(deEscalation.Participants.PreviousStep)))
                    End With
                    oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)

                Next


            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub
#End Region

#Region "Email Notification Methods"
        ''' <summary>
        ''' Applies the Recipients list by State on the caller's transaction: delete sets Deleted,
        ''' update rewrites the participant columns, insert adds rows with server-made ids.
        ''' Recipients must be non-Nothing.
        ''' </summary>
        Private Sub WFAddEmailNotification(oDbAccess As DBAccess)
            Dim oSql As New StringBuilder(256)
            Dim alParamValues As New ArrayList
            Try
                oSql.Append("UPDATE WorkflowProcessNotification SET Deleted=0x1 WHERE NotificationId=@NotificationId")
                For Each deNotification In structStepDefinition.Recipients.Where(Function(State) State.State = "delete")
                    alParamValues.Clear()
                    ' Id picks the notification row and is passed as the Nullable Guid it is,
                    ' without GetGUID.
                    alParamValues.Add(New CPDBParameter("@NotificationId", DbType.Guid, deNotification.Id))
                    oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                Next


                With oSql
                    .Clear()
                    .Append("UPDATE WorkflowProcessNotification         ")
                    .Append("SET    ParticipantType = @ParticipantType, ")
                    .Append("       ParticipantCode = @ParticipantCode, ")
                    .Append("       ParticipantId = @ParticipantId,     ")
                    .Append("       PreviousStepId = @PreviousStepId,   ")
                    .Append("       UpdatedBy = @UpdatedBy,             ")
                    .Append("       UpdatedOn = Getdate()               ")
                    .Append("WHERE  NotificationId = @NotificationId    ")
                End With

                ' Updates keep the row's ProcessStepId and rewrite only participant, previous-step
                ' and audit columns.
                For Each deNotification In structStepDefinition.Recipients.Where(Function(State) State.State = "update")
                    With alParamValues
                        .Clear()
                        .Add(New CPDBParameter("@ParticipantType", DbType.String, deNotification.ParticipantType))
                        .Add(New CPDBParameter("@ParticipantCode", DbType.String, deNotification.ParticipantCode))
                        .Add(New CPDBParameter("@ParticipantId", DbType.Guid, GetGUID(deNotification.ParticipantId)))
                        .Add(New CPDBParameter("@PreviousStepId", DbType.Guid, GetGUID(deNotification.PreviousStep)))
                        .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))
                        .Add(New CPDBParameter("@NotificationId", DbType.Guid, deNotification.Id))
                        oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                    End With
                Next

                With oSql
                    .Clear()
                    .Append("INSERT INTO WorkflowProcessNotification ")
                    .Append("           (NotificationId,             ")
                    .Append("            ProcessStepId,              ")
                    .Append("            ParticipantType,            ")
                    .Append("            ParticipantCode,            ")
                    .Append("            ParticipantId,              ")
                    .Append("            PreviousStepId,             ")
                    .Append("            CreatedOn,                  ")
                    .Append("            CreatedBy)                  ")
                    .Append("VALUES     (newid(),                    ")
                    .Append("            @ProcessStepId,             ")
                    .Append("            @ParticipantType,           ")
                    .Append("            @ParticipantCode,           ")
                    .Append("            @ParticipantId,             ")
                    .Append("            @PreviousStepId,            ")
                    .Append("            Getdate(),                  ")
                    .Append("            @CreatedBy)                 ")
                End With

                ' Inserts take ProcessStepId from structStepDefinition and CreatedBy from its
                ' ResourceId; CreatedOn is set by the server.
                For Each deNotification In structStepDefinition.Recipients.Where(Function(State) State.State = "insert")
                    With alParamValues
                        .Clear()
                        .Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                        .Add(New CPDBParameter("@ParticipantType", DbType.String, deNotification.ParticipantType))
                        .Add(New CPDBParameter("@ParticipantCode", DbType.String, deNotification.ParticipantCode))
                        .Add(New CPDBParameter("@ParticipantId", DbType.Guid, GetGUID(deNotification.ParticipantId)))
                        .Add(New CPDBParameter("@PreviousStepId", DbType.Guid, GetGUID(deNotification.PreviousStep)))
                        .Add(New CPDBParameter("@CreatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))
                    End With
                    oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub
#End Region

#Region "Execution Logic Methods"
        ''' <summary>
        ''' Saves the step's action stored procedure name: update first, and insert only when the
        ''' update matched no row.
        ''' </summary>
        Private Sub WFSaveActionStep(oDbAccess As DBAccess)
            Dim oSql As New StringBuilder(256)
            Dim alParamValues As New ArrayList
            Try
                oSql.Append("UPDATE WorkflowProcessActionStep SET ActionSP=@ActionSP where ProcessStepId=@ProcessStepId")
                With alParamValues
                    .Add(New CPDBParameter("@ActionSP", DbType.String, structStepDefinition.StoredProcedure))
                    .Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                End With
                ' A zero result from ExecuteWithTran is taken to mean no row exists for this step,
                ' as on the first save of a new action step. The same two parameters serve the
                ' INSERT because both statements use the same names.
                If oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0) = 0 Then
                    oSql.Clear()
                    oSql.Append("INSERT INTO WorkflowProcessActionStep (ActionSP,ProcessStepId) values(@ActionSP,@ProcessStepId)")
                    oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Sub

        ''' <summary>
        ''' Lists stored procedures whose names begin with WFCALC in any case, as two identical
        ''' columns, with a blank row at index 0.
        ''' </summary>
        Private Function WFGetActionSPs() As DataTable
            Dim sSQL As String
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim dr As DataRow
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try

                objAcc = New DBAccess
                sSQL = "Select name As Name1, name As Name2 from sysobjects " & _
                " WITH (NOLOCK) where xtype='P' and upper(name) like 'WFCALC%' order by name1"

                ds = objAcc.ExecuteDataSet(sSQL, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                dt = ds.Tables(0)
                ' The blank row is filled by column position, so both columns must stay in the
                ' SELECT in this order.
                dr = dt.NewRow()
                dr(0) = ""
                dr(1) = ""
                dt.Rows.InsertAt(dr, 0)
                Return dt

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If Not objAcc Is Nothing Then
                    objAcc.ReleaseObjects()
                    objAcc = Nothing
                End If


            End Try
        End Function
#End Region

#Region "Survey Step Methods"
        ''' <summary>
        ''' Saves the step's survey settings: update first, insert when no row matched, both on the
        ''' caller's transaction.
        ''' </summary>
        Private Sub WFSaveSurveyStep(oDbAccess As DBAccess)
            Dim oSql As New StringBuilder(256)
            Dim alParamValues As New ArrayList
            Try

                With oSql
                    .Append("UPDATE WorkflowProcessStepSurvey      ")
                    .Append("SET    SurveyId = @SurveyId,          ")
                    .Append("       Responses = @Responses,        ")
                    .Append("       WaitTime = @WaitTime,          ")
                    .Append("       Wait = @Wait                   ")
                    .Append("where  ProcessStepId = @ProcessStepId ")


                    With alParamValues
                        ' Nullable values are passed as held; SurveyId, AutoPercentComplete,
                        ' AutoNumberOfDays and AutoComplete without a value go to the parameters
                        ' that way.
                        .Add(New CPDBParameter("@SurveyId", DbType.Guid, structStepDefinition.SurveyId))
                        .Add(New CPDBParameter("@Responses", DbType.Decimal, structStepDefinition.AutoPercentComplete))
                        .Add(New CPDBParameter("@WaitTime", DbType.Decimal, structStepDefinition.AutoNumberOfDays))
                        .Add(New CPDBParameter("@Wait", DbType.Boolean, structStepDefinition.AutoComplete))
                        .Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                    End With

                    ' A zero result means the step has no survey row yet, so the INSERT runs with
                    ' the same parameter list, whose names match both statements.
                    If oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0) = 0 Then
                        With oSql
                            .Clear()
                            .Append("INSERT INTO WorkflowProcessStepSurvey ")
                            .Append("           (SurveyId,                 ")
                            .Append("            Responses,                ")
                            .Append("            WaitTime,                 ")
                            .Append("            Wait,                     ")
                            .Append("            ProcessStepId)            ")
                            .Append("values     (@SurveyId,                ")
                            .Append("            @Responses,               ")
                            .Append("            @WaitTime,                ")
                            .Append("            @Wait,                    ")
                            .Append("            @ProcessStepId)           ")
                        End With
                        oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                    End If

                End With

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Sub

        ''' <summary>
        ''' Lists surveys that can be chosen for a step, optionally together with the survey the
        ''' step already uses.
        ''' </summary>
        Private Function WFGetSurveys() As DataTable
            Dim sSql As String
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess

                ' The base list keeps surveys that are not deleted, not expired, have no trigger
                ' type, and either have status S in any case or have Manualtags set.
                sSql = "SELECT SurveyId, SurveyName FROM Survey" & _
                    " WHERE Deleted=0 AND ExpireDate>GetDate()" & _
                    " AND (TriggerType IS NULL OR TriggerType='')" & _
                    " AND (UPPER(Surveystatus) ='S' OR Manualtags=1) "

                ' For a known step, the survey linked to it is added through UNION when the step,
                ' its process definition and its state definition are all live and the state
                ' definition is active. UNION also drops the duplicate when that survey is in the
                ' base list.
                If structStepDefinition.ProcessStepId IsNot Nothing Then

                    sSql += "union "
                    sSql += "select s.SurveyId, s.SurveyName from survey s inner join WorkflowProcessStepSurvey ss on ss.surveyid=s.surveyid inner join WorkflowProcessStep ps on ps.ProcessStepId=ss.ProcessStepId and ps.deleted=0 inner join WorkflowProcessDefinition d on ps.wfprocessid=d.WorkflowProcessDefinitionid and d.deleted=0  inner join WorkflowStateDefinition sd on sd.WorkflowStateDefinitionid=d.WorkflowStateDefinitionid and sd.deleted=0 and sd.active=1 where ss.processstepid=? "

                End If

                ' The ORDER BY comes last, so it sorts the combined result of both halves.
                sSql += " ORDER By SurveyName"

                ' The parameter is added under the same condition as the UNION, so the single ?
                ' always has exactly one value and the base query alone gets none.
                If structStepDefinition.ProcessStepId IsNot Nothing Then

                    alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))

                End If

                ds = objAcc.ExecuteDataSet(sSql, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                dt = ds.Tables(0)

                Return dt

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If Not objAcc Is Nothing Then
                    objAcc.ReleaseObjects()
                    objAcc = Nothing
                End If

            End Try
        End Function

#End Region

        ''' <summary>
        ''' Reads the enterprise URL and SSL flag from the first ServerSettings row.
        ''' </summary>
        Private Function WFGetEnterpriseUrl(ByRef bSSLEnabled As Boolean) As String

            Dim dOutputReader As IDataReader = Nothing
            Dim sSQL As String
            Dim sEnterPriseUrl As String = String.Empty
            Dim oAccess As DBAccess = Nothing

            Try
                oAccess = New DBAccess

                ' ISNULL turns a null URL into a single space, which Trim reduces to String.Empty,
                ' so GetString never meets a null.
                sSQL = "SELECT ISNULL(EnterpriseURL, ' ') AS EnterpriseURL, EnableSSL FROM ServerSettings  WITH (NOLOCK)"

                dOutputReader = oAccess.ExecuteReader(sSQL, Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)

                If dOutputReader.Read() Then

                    sEnterPriseUrl = dOutputReader.GetString(0).Trim()

                    If Not dOutputReader.IsDBNull(1) Then

                        bSSLEnabled = dOutputReader.GetBoolean(1)

                    End If

                End If

                Return sEnterPriseUrl

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If Not dOutputReader Is Nothing Then

                    If Not dOutputReader.IsClosed Then

                        dOutputReader.Close()

                    End If

                    dOutputReader.Dispose()
                    dOutputReader = Nothing

                End If

                If Not oAccess Is Nothing Then

                    oAccess.ReleaseObjects()
                    oAccess = Nothing

                End If

            End Try
        End Function


        ''' <summary>
        ''' Builds the ids of every transition that starts or ends at
        ''' structStepDefinition.ProcessStepId, joined by a vertical bar. There is no Deleted
        ''' filter, so retired transitions are included.
        ''' </summary>
        Private Function GetConnectedTransitionsHelper() As String

            Dim dOutputReader As IDataReader = Nothing
            Dim oSql As New StringBuilder
            Dim sTransitions As New StringBuilder
            Dim oDbAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList


            Try

                oDbAccess = New DBAccess

                'Retrieve all connected transitions.

                oSql.Append("SELECT TransitionId FROM WorkflowProcessStepTransition WHERE FromStepId=? UNION ")
                ' UNION drops duplicates, so a transition from the step back to itself appears
                ' once.
                oSql.Append("SELECT TransitionId FROM WorkflowProcessStepTransition WHERE ToStepId=? ")

                ' Both positional parameters carry the same step id; their names do not match the
                ' columns, so only their order ties them to the two ? marks.
                alParamValues.Add(New CPDBParameter("@FromStateId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                alParamValues.Add(New CPDBParameter("@ToStateId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))

                dOutputReader = oDbAccess.ExecuteReader(oSql.ToString(), alParamValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alParamValues.Clear()

                ' The first id goes in without a separator and each later one is prefixed with a
                ' bar: ids T1, T2, T3 give T1|T2|T3, a single id gives T1, and no rows give
                ' String.Empty.
                If dOutputReader.Read() Then

                    sTransitions.Append(dOutputReader.GetValue(0).ToString())

                    While dOutputReader.Read()

                        sTransitions.Append("|" & dOutputReader.GetValue(0).ToString())

                    End While

                End If

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If Not dOutputReader Is Nothing Then

                    If Not dOutputReader.IsClosed Then

                        dOutputReader.Close()

                    End If

                    dOutputReader.Dispose()
                    dOutputReader = Nothing

                End If

                If Not oDbAccess Is Nothing Then

                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing

                End If

            End Try

            Return sTransitions.ToString()

        End Function
        ''' <summary>
        ''' Returns HTML anchors for the attachments of an entity; a single row can yield both a
        ''' file link and a web link.
        ''' </summary>
        Private Function WFGetKMAttachments(sResourceId As String, sStepId As String, sType As String) As String
            Dim sFiles As String = String.Empty
            Dim dt As DataTable
            Dim row As DataRow
            Try
                dt = WFGetKMAttachmentsByEntity(sResourceId, sStepId, sType)
                For Each row In dt.Rows
                    ' Rows with a file name become a call to the page's downloadfile script with
                    ' the HTML-encoded AttachmentId; the encoded FileName is the link text.
                    If row("FileName").ToString().Trim.Length > 0 Then
                        sFiles &= "<a style='TEXT-DECORATION:underline;cursor:hand' " & "href=""Javascript:downloadfile('" & WebUtility.HtmlEncode(row("AttachmentId").ToString()) & "')"">" & WebUtility.HtmlEncode(row("FileName").ToString()) & "</a><br>"
                    End If

                    ' Web links pass through EncodeWebLink, so a script link ends up with an empty
                    ' href while its encoded Title still shows.
                    If row("WebLink").ToString().Trim.Length > 0 Then
                        sFiles &= "<a style='TEXT-DECORATION:underline;cursor:hand' href='" & EncodeWebLink(row("WebLink").ToString()) & "' target=""page 100A"">" & WebUtility.HtmlEncode(row("Title").ToString()) & "</a><br>"
                    End If
                Next
                Return sFiles
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Function
        ''' <summary>
        ''' Same link rules as WFGetKMAttachments, with each link wrapped in a span element and the
        ''' text built in a StringBuilder.
        ''' </summary>
        Private Function WFGetKMAttachmentsForSM(sResourceId As String, sStepId As String, sType As String) As String
            Dim dtAttachments As DataTable
            Dim drAttachment As DataRow
            Dim sb As New Text.StringBuilder(2048)

            Try
                dtAttachments = WFGetKMAttachmentsByEntity(sResourceId, sStepId, sType)
                With sb
                    For Each drAttachment In dtAttachments.Rows
                        If drAttachment("FileName").ToString().Trim.Length > 0 Then
                            .Append("<span> ")
                            .AppendFormat("<a style='TEXT-DECORATION:underline;cursor:hand' href=""Javascript:downloadfile('{0}')"">{1}</a><br>", WebUtility.HtmlEncode(drAttachment("AttachmentId").ToString()), WebUtility.HtmlEncode(drAttachment("FileName").ToString()))
                            .Append("</span> ")
                        End If

                        If drAttachment("WebLink").ToString().Trim.Length > 0 Then
                            .Append("<span> ")
                            .AppendFormat("<a style='TEXT-DECORATION:underline;cursor:hand' href='{0}' target=""page 100A"">{1}</a><br>", EncodeWebLink(drAttachment("WebLink").ToString()), WebUtility.HtmlEncode(drAttachment("Title").ToString()))
                            .Append("</span> ")
                        End If
                    Next
                End With

                Return sb.ToString
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Function

        ''' <summary>
        ''' Checks a web link for a script scheme before it is placed inside a single-quoted href.
        ''' </summary>
        Private Function EncodeWebLink(sLink As String) As String
            ' The check runs on a copy with all whitespace and control characters removed, so a
            ' link like ' Java Script:go()' compacts to 'JavaScript:go()' and is caught despite
            ' the spaces.
            Dim sCompact As String = New String(sLink.Where(Function(c) Not Char.IsWhiteSpace(c) AndAlso Not Char.IsControl(c)).ToArray())
            ' A link starting with that scheme in any case gives String.Empty, leaving an empty
            ' href.
            If sCompact.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase) Then
                Return String.Empty
            End If
            ' Any other link is returned HTML-encoded from the original text, not the compacted
            ' copy, so a single quote inside it becomes &#39; and cannot end the href early.
            Return WebUtility.HtmlEncode(sLink)
        End Function

        ''' <summary>
        ''' Runs the GetAttachmentsForProfile stored procedure with ResourceId, Type and Id and
        ''' returns its first result table.
        ''' </summary>
        Private Function WFGetKMAttachmentsByEntity(sResourceId As String, sEntityId As String, sType As String) As DataTable
            Dim ds As DataSet = New DataSet
            Dim objAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAccess = New DBAccess

                alParamValues.Add(New CPDBParameter("@ResourceId", DbType.Guid, GetGUID(sResourceId)))
                alParamValues.Add(New CPDBParameter("@Type", DbType.String, sType))
                alParamValues.Add(New CPDBParameter("@Id", DbType.Guid, GetGUID(sEntityId)))

                ds = objAccess.ExecuteDataSet("GetAttachmentsForProfile", alParamValues, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

                ' AcceptChanges marks every loaded row Unchanged, so the returned table reports no
                ' pending changes.
                ds.AcceptChanges()

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not objAccess Is Nothing Then

                    objAccess.ReleaseObjects()
                    objAccess = Nothing

                End If

            End Try
            ' Read after Finally; a failure has already thrown by then, so ds holds the
            ' procedure's result here.
            Return ds.Tables(0)
        End Function
        'UPS-709
        Private Function WFGetRQAttachments(sResourceId As String, sRequestid As String) As DataTable
            ' Returns attachments of a request, combining those created by resources with those
            ' created by contacts.
            Dim ds As DataSet = New DataSet()
            Dim oSql As New StringBuilder
            Dim oDBAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                oDBAccess = New DBAccess

                'UPS-709
                With oSql
                    .Append(" SELECT ra.AttachmentId, ra.name ,ra.wfstepid ")
                    .Append(" FROM RequestAttachment ra  WITH (NOLOCK) INNER JOIN Resources r  WITH (NOLOCK) on ra.CreatedBy = r.ResourceId ")
                    ' Resource-created attachments are listed when shared or created by
                    ' sResourceId; in the contact half the test is on the contact row's own
                    ' CreatedBy.
                    .Append(" WHERE ra.requestid=? and (ra.Shared = 0x1 or ra.CreatedBy=?) ")
                    .Append(" UNION ")
                    .Append(" SELECT ra.AttachmentId, ra.name ,ra.wfstepid ")
                    .Append(" FROM RequestAttachment ra  WITH (NOLOCK) INNER JOIN Contact c  WITH (NOLOCK) on ra.CreatedBy = c.ContactID ")
                    .Append(" WHERE ra.requestid=? and (ra.Shared = 0x1 or c.CreatedBy=?) ")
                End With

                ' Four positional values: request id and resource id for the resource half of the
                ' UNION, then the same two for the contact half.
                alParamValues.Add(New CPDBParameter("@ResRequestID", DbType.Guid, GetGUID(sRequestid)))
                alParamValues.Add(New CPDBParameter("@ResCreatedBy", DbType.Guid, GetGUID(sResourceId)))
                alParamValues.Add(New CPDBParameter("@ConRequestID", DbType.Guid, GetGUID(sRequestid)))
                alParamValues.Add(New CPDBParameter("@ConCreatedBy", DbType.Guid, GetGUID(sResourceId)))

                ds = oDBAccess.ExecuteDataSet(oSql.ToString(), alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                ds.AcceptChanges()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                oSql = Nothing
                If Not oDBAccess Is Nothing Then

                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing

                End If
            End Try
            Return ds.Tables(0)
        End Function
        ''' <summary>
        ''' Looks up the display name of a shape code in WorkflowShapes.
        ''' </summary>
        Private Function WFGetStepTypeName(sCode As String) As String
            Dim dOutputReader As IDataReader = Nothing
            Dim sSQL As String
            Dim sShapeName As String = String.Empty
            Dim oAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                oAccess = New DBAccess

                sSQL = "SELECT Name FROM WorkflowShapes  WITH (NOLOCK) where Code=?"

                alParamValues.Add(New CPDBParameter("@Code", DbType.String, sCode))
                dOutputReader = oAccess.ExecuteReader(sSQL, alParamValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                ' Only the first match is read; with no match the name stays String.Empty.
                If dOutputReader.Read() Then
                    sShapeName = dOutputReader.GetString(0)
                End If
                Return sShapeName
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dOutputReader Is Nothing Then

                    If Not dOutputReader.IsClosed Then

                        dOutputReader.Close()

                    End If

                    dOutputReader.Dispose()
                    dOutputReader = Nothing

                End If

                If Not oAccess Is Nothing Then

                    oAccess.ReleaseObjects()
                    oAccess = Nothing

                End If

            End Try
        End Function
        ''' <summary>
        ''' Tests for any non-deleted transition leaving the step.
        ''' </summary>
        Private Function WFCheckIfTransitionsExist(sStepId As String) As Boolean
            Dim dOutputReader As IDataReader = Nothing
            Dim sSQL As String
            Dim bResult As Boolean = False
            Dim oAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                oAccess = New DBAccess

                sSQL = "SELECT * FROM WorkflowProcessStepTransition  WITH (NOLOCK) where FromStepId=? and Deleted=0"
                alParamValues.Add(New CPDBParameter("@FromStepId", DbType.Guid, GetGUID(sStepId)))
                dOutputReader = oAccess.ExecuteReader(sSQL, alParamValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                ' The selected columns are never read; only whether a first row exists decides the
                ' result.
                If dOutputReader.Read() Then
                    bResult = True
                End If
                Return bResult
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dOutputReader Is Nothing Then

                    If Not dOutputReader.IsClosed Then

                        dOutputReader.Close()

                    End If

                    dOutputReader.Dispose()
                    dOutputReader = Nothing

                End If

                If Not oAccess Is Nothing Then

                    oAccess.ReleaseObjects()
                    oAccess = Nothing

                End If

            End Try
        End Function

        ''' <summary>
        ''' Reads the Active and Editable flags of the state definition behind a process definition
        ''' and turns them into one result.
        ''' </summary>
        Private Function WFCheckIfProcessIsActive(sProcessId As String) As Boolean
            Dim dOutputReader As IDataReader = Nothing
            Dim sSQL As String
            Dim bActive As Boolean = False
            Dim bEditable As Boolean = False
            Dim oDbAccess As DBAccess = Nothing
            Dim alParamValues As New ArrayList
            Dim bResult As Boolean = False

            Try
                oDbAccess = New DBAccess

                'This sql stmt returns TRUE if the WF Process State is Active OR (Inactive AND Non Editable).
                'This sql stmt returns FALSE if the WF Process State is Inactive AND Editable.
                sSQL = "select s.Active,s.Editable from WorkflowStateDefinition s join WorkflowProcessDefinition d on d.WorkflowStateDefinitionId=s.WorkflowStateDefinitionId where d.WorkflowProcessDefinitionId=?"
                alParamValues.Add(New CPDBParameter("@ProcessId", DbType.Guid, GetGUID(sProcessId)))
                dOutputReader = oDbAccess.ExecuteReader(sSQL, alParamValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alParamValues.Clear()
                ' With no matching row both flags stay False, which falls into the inactive,
                ' non-editable case and returns True.
                If dOutputReader.Read() Then
                    bActive = dOutputReader.GetBoolean(0)
                    bEditable = dOutputReader.GetBoolean(1)
                End If

                ' Outcomes: Active gives True whatever Editable is; inactive and not editable
                ' gives True; inactive and editable gives False.
                If bActive = True Then
                    bResult = True

                ElseIf bActive = False And bEditable = False Then
                    bResult = True

                ElseIf bActive = False And bEditable = True Then
                    bResult = False

                Else
                    bResult = True

                End If

                Return bResult

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dOutputReader Is Nothing Then

                    If Not dOutputReader.IsClosed Then

                        dOutputReader.Close()

                    End If

                    dOutputReader.Dispose()
                    dOutputReader = Nothing

                End If

                If Not oDbAccess Is Nothing Then

                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If

            End Try

        End Function
        ''' <summary>
        ''' Returns the transitions that lead into a step, each with the step type of the step they
        ''' come from.
        ''' </summary>
        Private Function WFGetPreviousSteps(sStepId As String) As DataTable
            Dim ds As New DataSet
            Dim sSql As String
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess

                ' s.StepType is put in front of every column of the transition; the inner join
                ' drops transitions whose source step is deleted or of type STP.
                sSql = "SELECT s.StepType, t.* FROM WorkflowProcessStepTransition t  WITH (NOLOCK)" & _
                " join WorkflowProcessStep s on s.ProcessStepId=t.FromStepId and s.StepType not in ('STP') and s.Deleted=0 where t.ToStepId=? and t.Deleted=0 "
                alParamValues.Add(New CPDBParameter("@ToStepId", DbType.Guid, GetGUID(sStepId)))
                ds = objAcc.ExecuteDataSet(sSql, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                alParamValues.Clear()

                ds.AcceptChanges()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try
            Return ds.Tables(0)
        End Function
        ''' <summary>
        ''' Collects every ancestor of a step by walking predecessor links backward, using a
        ''' work-list table of Id and Processed flag.
        ''' </summary>
        Private Function WFGetAllPreviousSteps(sStepId As String) As String
            Dim dOutputReader As IDataReader = Nothing
            Dim searchSql As New System.Text.StringBuilder()
            Dim sSql As String = String.Empty
            Dim dt As New DataTable
            Dim dt2 As New DataTable
            Dim dr, dr2 As DataRow
            Dim rarr() As DataRow
            Dim sFirstStep As String = String.Empty, sWorkingStep As String = String.Empty
            Dim iRowNum As Integer = 0
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess
                Dim col As New DataColumn

                col.DataType = Type.GetType("System.String")
                col.AllowDBNull = False
                col.ColumnName = "Id"
                dt.Columns.Add(col)

                col = New DataColumn
                col.DataType = Type.GetType("System.String")
                col.AllowDBNull = False
                col.ColumnName = "Processed"
                dt.Columns.Add(col)

                ' Finds the first step of the same process. If several rows match, the last one
                ' read wins; if none match, sFirstStep stays String.Empty and the walk only ends
                ' once nothing is left to visit.
                sSql = "select ProcessStepId from WorkflowProcessStep where WFProcessId in (select WFProcessId from WorkflowProcessStep where ProcessStepId=?) and deleted=0 and FirstStep=1"
                alParamValues.Add(New CPDBParameter("@CurrentStepId", DbType.Guid, GetGUID(sStepId)))
                dOutputReader = objAcc.ExecuteReader(sSql, alParamValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alParamValues.Clear()
                While dOutputReader.Read()
                    sFirstStep = dOutputReader.GetValue(0).ToString().ToUpper()
                End While

                dOutputReader.Close()
                dOutputReader.Dispose()

                sWorkingStep = sStepId

                ' Example: for a chain F to A to B to C with F the first step, starting at C adds
                ' B, then from B adds A, then from A adds F; F equals sFirstStep, so the loop
                ' ends, and the output below is 'B','A'.
                While (sWorkingStep <> sFirstStep)

                    dt2 = WFGetPreviousSteps(sWorkingStep)
                    ' Marks the current step as visited; the start step is not in the table at
                    ' first, so the first pass marks nothing.
                    rarr = dt.Select("Id='" & sWorkingStep & "' ")
                    iRowNum = 0
                    While iRowNum < rarr.Length
                        rarr(iRowNum)("Processed") = "1"
                        iRowNum += 1
                    End While
                    dt.AcceptChanges()

                    For Each dr2 In dt2.Rows
                        ' An id already in the table, visited or not, is not added again, which
                        ' keeps a cycle of transitions from looping forever.
                        If dt.Select("Id='" & dr2("FromStepId").ToString() & "' ").Length = 0 Then
                            dr = dt.NewRow()
                            dr("Id") = dr2("FromStepId").ToString().ToUpper()
                            dr("Processed") = "0"
                            dt.Rows.Add(dr)
                        End If
                    Next
                    dt.AcceptChanges()
                    dt2.Clear()

                    ' The first row still unvisited becomes the next working step; when there is
                    ' none, the walk ends even if the first step was never reached.
                    rarr = dt.Select("Processed=0")
                    If rarr.Length <= 0 Then
                        Exit While
                    End If
                    sWorkingStep = rarr(0)("Id").ToString().ToUpper()
                End While

                For Each dr In dt.Rows
                    ' Ids are quoted and comma-joined in table order, skipping the first step and
                    ' the start step; the start step can appear in the table only when a cycle
                    ' leads back to it.
                    If dr(0) <> sFirstStep And Not String.Equals(dr(0).ToString(), sStepId, StringComparison.OrdinalIgnoreCase) Then
                        If searchSql.Length = 0 Then
                            searchSql.Append("'" + dr(0) + "'")
                        Else
                            searchSql.Append(",'" + dr(0) + "'")
                        End If
                    End If
                Next

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dOutputReader Is Nothing Then

                    If Not dOutputReader.IsClosed Then

                        dOutputReader.Close()

                    End If

                    dOutputReader.Dispose()
                    dOutputReader = Nothing

                End If

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try
            Return searchSql.ToString()
        End Function

        ''' <summary>
        ''' Lists the steps reachable in one transition, by name, with a blank first row.
        ''' </summary>
        Private Function WFGetNextSteps(sStepId As String) As DataTable
            Dim ds As New DataSet
            Dim oSql As New Text.StringBuilder(256)
            Dim dt As New DataTable
            Dim dr As DataRow

            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try

                objAcc = New DBAccess

                ' Both the transition and the target step must be non-deleted for a target to be
                ' listed.
                oSql.Append("SELECT name, processstepid FROM workflowprocessstep WITH (NOLOCK) WHERE processstepid IN ")
                oSql.Append("(SELECT tostepid FROM  WorkflowProcessStepTransition WITH (NOLOCK) WHERE FromStepId = ? AND deleted=0X0) AND deleted=0X0 ORDER BY name")

                alParamValues.Add(New CPDBParameter("@FromStepId", DbType.Guid, GetGUID(sStepId)))

                ds = objAcc.ExecuteDataSet(oSql.ToString(), alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)

                alParamValues.Clear()

                ds.AcceptChanges()
                dt = ds.Tables(0)
                ' The blank row at index 0 carries an empty name and Guid.Empty as its id, filled
                ' by column position.
                dr = dt.NewRow()
                dr(0) = ""
                dr(1) = System.Guid.Empty
                dt.Rows.InsertAt(dr, 0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not ds Is Nothing Then

                    ds.Dispose()
                    ds = Nothing

                End If

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try

            Return dt

        End Function
#Region "Join Decision Methods"

        ''' <summary>
        ''' Writes the join type and vote value of a step on the caller's transaction, choosing the
        ''' statement from the existing row and sJoin.
        ''' </summary>
        Private Sub WFSaveJoinDecision(oDbAccess As DBAccess, sJoin As String, iVoteValue As Integer?, sProcessStepId As String)
            Dim sSQL As String = String.Empty
            Dim dt As New DataTable
            Dim alParamValues As New ArrayList
            Try

                ' Passing False reads rows even when marked deleted, so a retired join row is
                ' found and revived by the UPDATE rather than a second row being inserted.
                dt = WFGetJoinDecision(sProcessStepId, False)

                ' And evaluates both sides, and sJoin.Length is read in every branch, so sJoin
                ' must not be Nothing. An existing row with an empty sJoin is retired.
                If dt.Rows.Count > 0 And sJoin.Length = 0 Then

                    sSQL = "UPDATE WorkflowProcessJoinDecision SET Deleted=0X1 WHERE ProcessStepId=@ProcessStepId"

                Else

                    If dt.Rows.Count > 0 And sJoin.Length > 0 Then

                        ' An existing row with a join type is rewritten and revived in one
                        ' statement.
                        sSQL = "UPDATE WorkflowProcessJoinDecision SET JoinType=@JoinType,VoteValue=@VoteValue,Deleted=0X0 WHERE ProcessStepId=@ProcessStepId"

                    Else

                        If dt.Rows.Count = 0 And sJoin.Length > 0 Then
                            sSQL = "INSERT INTO WorkflowProcessJoinDecision (JoinType,VoteValue,ProcessStepId) VALUES(@JoinType,@VoteValue,@ProcessStepId)"

                        Else

                            ' No row and no join type: there is nothing to save and no statement
                            ' runs.
                            Return

                        End If
                    End If
                End If


                ' Only the update and the insert use @JoinType and @VoteValue; the retiring
                ' statement binds just the step id.
                If sJoin.Length > 0 Then
                    alParamValues.Add(New CPDBParameter("@JoinType", DbType.String, sJoin))
                    ' A missing vote value is sent as DBNull.Value: iVoteValue Nothing stores
                    ' NULL, iVoteValue 2 stores 2.
                    alParamValues.Add(New CPDBParameter("@VoteValue", DbType.Int32, IIf(iVoteValue.HasValue = False, DBNull.Value, iVoteValue)))
                End If

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(sProcessStepId)))

                oDbAccess.ExecuteWithTran(sSQL, alParamValues, CommandType.Text, 0)

                alParamValues.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

#End Region

#Region "Split Decision Methods"
        ''' <summary>
        ''' Applies the SplitDecisions list by State on the caller's transaction: deletes set
        ''' Deleted, then updates, then inserts. SplitDecisions must be non-Nothing.
        ''' </summary>
        Private Sub WFSaveSplitDecision(oDbAccess As DBAccess)
            Dim oSql As New Text.StringBuilder(256)
            Dim alParamValues As New ArrayList

            Try

                oSql.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=0x1 WHERE DecisionId=@DecisionId")
                For Each deSplit In structStepDefinition.SplitDecisions.Where(Function(State) State.State = "delete")
                    alParamValues.Clear()
                    alParamValues.Add(New CPDBParameter("@DecisionId", DbType.Guid, deSplit.DecisionId))
                    oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                Next

                With oSql
                    .Clear()
                    .Append("UPDATE WorkflowProcessSplitDecision           ")
                    ' An update also rewrites ProcessStepId to the current step, so every updated
                    ' decision ends up owned by structStepDefinition.ProcessStepId.
                    .Append("SET    ProcessStepId = @ProcessStepId,        ")
                    .Append("       NextStepId = @NextStepId,              ")
                    .Append("       DecisionType = @DecisionType,          ")
                    .Append("       Condition = @Condition,                ")
                    .Append("       DecisionValue = @DecisionValue,        ")
                    .Append("       ValueDataType = @ValueDataType,        ")
                    .Append("       PreviousShapeType = @PreviousShapeType,")
                    .Append("       UpdatedOn = Getdate(),                 ")
                    .Append("       UpdatedBy = @UpdatedBy                 ")
                    .Append("WHERE  DecisionId = @DecisionId               ")
                End With

                For Each deSplit In structStepDefinition.SplitDecisions.Where(Function(State) State.State = "update")
                    With alParamValues
                        .Clear()
                        .Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                        .Add(New CPDBParameter("@NextStepId", DbType.Guid, deSplit.SplitGotoSteps))
                        .Add(New CPDBParameter("@DecisionType", DbType.String, deSplit.DecisionType))
                        .Add(New CPDBParameter("@Condition", DbType.String, deSplit.SplitCondition))
                        .Add(New CPDBParameter("@DecisionValue", DbType.String, deSplit.DecisionValue))
                        .Add(New CPDBParameter("@ValueDataType", DbType.Int32, deSplit.DecisionValueType))
                        .Add(New CPDBParameter("@PreviousShapeType", DbType.String, deSplit.PreviousStepType))
                        .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))
                        .Add(New CPDBParameter("@DecisionId", DbType.Guid, deSplit.DecisionId))

                        oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                    End With
                Next

                With oSql
                    .Clear()
                    .Append("INSERT INTO WorkflowProcessSplitDecision")
                    .Append("           (DecisionId,                 ")
                    .Append("            ProcessStepId,              ")
                    .Append("            NextStepId,                 ")
                    .Append("            DecisionType,               ")
                    .Append("            Condition,                  ")
                    .Append("            DecisionValue,              ")
                    .Append("            ValueDataType,              ")
                    .Append("            Deleted,                    ")
                    .Append("            PreviousShapeType,          ")
                    .Append("            CreatedOn,                  ")
                    .Append("            CreatedBy)                  ")
                    .Append("VALUES     (newId(),                    ")
                    .Append("            @ProcessStepId,             ")
                    .Append("            @NextStepId,                ")
                    .Append("            @DecisionType,              ")
                    .Append("            @Condition,                 ")
                    .Append("            @DecisionValue,             ")
                    .Append("            @ValueDataType,             ")
                    ' New decisions start live, with Deleted 0x0 and a server-made DecisionId.
                    .Append("            0x0,                        ")
                    .Append("            @PreviousShapeType,         ")
                    .Append("            Getdate(),                  ")
                    .Append("            @CreatedBy)                 ")
                End With

                For Each deSplit In structStepDefinition.SplitDecisions.Where(Function(State) State.State = "insert")
                    With alParamValues
                        .Clear()
                        .Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                        .Add(New CPDBParameter("@NextStepId", DbType.Guid, deSplit.SplitGotoSteps))
                        .Add(New CPDBParameter("@DecisionType", DbType.String, deSplit.DecisionType))
                        .Add(New CPDBParameter("@Condition", DbType.String, deSplit.SplitCondition))
                        .Add(New CPDBParameter("@DecisionValue", DbType.String, deSplit.DecisionValue))
                        .Add(New CPDBParameter("@ValueDataType", DbType.Int32, deSplit.DecisionValueType))
                        .Add(New CPDBParameter("@PreviousShapeType", DbType.String, deSplit.PreviousStepType))
                        .Add(New CPDBParameter("@CreatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))

                        oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                    End With
                Next

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub
        ''' <summary>
        ''' Reads the non-deleted split decisions of a step for display.
        ''' </summary>
        Private Function WFGetSplitDecision(sStepId As String) As DataTable
            Dim ds As New DataSet
            Dim sSql As String = String.Empty
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess

                ' isnull turns a missing PreviousShapeType into a single space; the target step's
                ' name is looked up per row by subquery, and the rows are sorted by that name.
                sSql = "select d.decisionid,d.nextstepid,d.decisiontype,d.condition,d.decisionvalue,d.valuedatatype, isnull(d.PreviousShapeType,' ' ) as PreviousShapeType , " & _
                       "(select name from workflowprocessstep WITH (NOLOCK) where processstepid =d.nextstepid) as name " & _
                       "from WorkflowProcessSplitDecision d WITH (NOLOCK) " & _
                       "where processstepid=? and deleted=0 order by name"

                alParamValues.Add(New CPDBParameter("@processstepid", DbType.Guid, GetGUID(sStepId)))

                ds = objAcc.ExecuteDataSet(sSql, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)

                alParamValues.Clear()
                ds.AcceptChanges()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If
            End Try
            Return ds.Tables(0)
        End Function
#End Region

        ''' <summary>
        ''' Reads the join decision rows of a step, with or without the retired ones.
        ''' </summary>
        Private Function WFGetJoinDecision(sStepId As String, bDeleted As Boolean) As DataTable

            Dim ds As New DataSet
            Dim sSql As String = String.Empty
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess
                ' bDeleted True adds the deleted=0 filter; False returns retired rows as well.
                If bDeleted Then
                    sSql = "select * from WorkflowProcessJoinDecision where ProcessStepId=? and deleted=0"
                Else
                    sSql = "select * from WorkflowProcessJoinDecision where ProcessStepId=? "
                End If


                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(sStepId)))

                ds = objAcc.ExecuteDataSet(sSql, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                alParamValues.Clear()

                ds.AcceptChanges()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try
            Return ds.Tables(0)
        End Function


        ''' <summary>
        ''' Reads the ActionSP of structStepDefinition.ProcessStepId.
        ''' </summary>
        Private Function WFGetActionStep() As String
            Dim sSQL As String
            Dim reader As IDataReader = Nothing
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList
            Dim sAction As String = String.Empty

            Try

                objAcc = New DBAccess

                ' There is no Deleted filter, so a retired action row still yields its ActionSP.
                sSQL = "SELECT ActionSP from WorkflowProcessActionStep WHERE ProcessStepId=?"

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))

                reader = objAcc.ExecuteReader(sSQL, alParamValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alParamValues.Clear()

                ' Only the first row counts, and a null ActionSP leaves the result as
                ' String.Empty.
                If reader.Read Then
                    If Not reader.IsDBNull(0) Then
                        sAction = reader(0).ToString
                    End If

                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not reader Is Nothing Then

                    If Not reader.IsClosed Then

                        reader.Close()

                    End If

                    reader.Dispose()
                    reader = Nothing

                End If

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If
            End Try
            Return sAction
        End Function
        ''' <summary>
        ''' Reads the survey settings of structStepDefinition.ProcessStepId together with details of
        ''' the linked survey.
        ''' </summary>
        Private Function WFGetSurveyStep() As DataTable
            Dim sSQL As String
            Dim ds As New DataSet
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try

                objAcc = New DBAccess

                ' The WHERE has no Deleted filter on the step survey row, so a retired setting is
                ' returned too.
                sSQL = "SELECT WS.SurveyId,Responses,WaitTime,SurveyName,SurveyStatus,Active,ManualTags,S.StartDate,S.ExpireDate From WorkflowProcessStepSurvey WS" &
                    " INNER JOIN Survey S ON WS.SurveyId=S.SurveyId" &
                    " WHERE ProcessStepId=?"
                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                ds = objAcc.ExecuteDataSet(sSQL, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                Return ds.Tables(0)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If
            End Try

        End Function

        ''' <summary>
        ''' Lists the completion statuses offered for a shape.
        ''' </summary>
        Private Function WFGetCurrentStepStatuses(sShapeCode As String) As DataTable
            Dim sSQL As String
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess

                ' Both sides are uppercased so the shape code matches in any case. A status is
                ' listed when it allows completion and is either not system defined, the COM
                ' status of the two survey shapes, or the default escalation status.
                sSQL = "select Description,Code from workflowprocessstepstate WITH (NOLOCK) where allowcomplete = 1 and (systemdefined=0 OR (Code='COM' and ShapeCode in ('UAS','SAS')) OR DefaultEscStatus=1) And deleted = 0 and upper(shapecode)=? order by Description"

                alParamValues.Add(New CPDBParameter("@ShapeCode", DbType.String, sShapeCode.ToUpper))
                ds = objAcc.ExecuteDataSet(sSQL, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                alParamValues.Clear()

                dt = ds.Tables(0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not ds Is Nothing Then

                    ds.Dispose()
                    ds = Nothing

                End If

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing
                End If

            End Try

            Return dt
        End Function
        ''' <summary>
        ''' Lists the completion statuses of the step types found among a step's direct
        ''' predecessors.
        ''' </summary>
        Private Function WFGetPreviousStepStatuses(sStepId As String) As DataTable
            Dim sSQL As String
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim dtSteps As New DataTable
            Dim dr As DataRow
            Dim alSteps As New ArrayList
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess

                ' Predecessors come from WFGetPreviousSteps, so STP and deleted source steps are
                ' already left out.
                dtSteps = WFGetPreviousSteps(sStepId)
                For Each dr In dtSteps.Rows
                    alSteps.Add(dr("FromStepId").ToString())
                Next

                ' With no predecessors no query runs and the column-less table created above is
                ' returned.
                If alSteps.Count > 0 Then

                    ' distinct keeps one row per status when several predecessors share a step
                    ' type.
                    sSQL = "select distinct sh.Name, sh.code as ShapeCode,ss.Description,ss.Code from workflowprocessstepstate ss" & _
                    " join workflowshapes sh on sh.code=ss.shapecode" & _
                    " and sh.deleted=0 join workflowprocessstep s" & _
                    " on s.steptype=sh.code and s.ProcessStepId in(" + BuildParameters(alSteps) + ")" & _
                    " where ss.allowcomplete = 1 and (ss.SystemDefined=0 OR (ss.Code='COM' and ss.ShapeCode in ('UAS','SAS')) OR  ss.DefaultEscStatus=1) And ss.deleted = 0 order by sh.Name, ss.Description"

                    ' The IN list and its parameters are both produced from the same alSteps list,
                    ' so their counts stay in step.
                    alParamValues = AppendParameters(alSteps, DbType.Guid, "")

                    ds = objAcc.ExecuteDataSet(sSQL, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                    alParamValues.Clear()

                    dt = ds.Tables(0)

                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not ds Is Nothing Then

                    ds.Dispose()
                    ds = Nothing

                End If
                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing
                End If
            End Try
            Return dt
        End Function

#Region "Copy Project Methods"

        ''' <summary>
        ''' Lists the single-select project UDFs of one title definition type, with a blank row
        ''' first.
        ''' </summary>
        Private Function WFGetProjectUDFs(sEntity As String) As DataTable
            Dim dt As New DataTable
            Dim dr As DataRow
            Dim sSQL As String
            Dim ds As New DataSet
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess

                ' A custom caption replaces the item name when bCustomCaption is 1; only
                ' unused-flag 0 items associated with PRJ qualify.
                sSQL = "select d.Item, case when dd.bCustomCaption =1 then dd.Caption else d.Item end as name FROM TitleDefinition d " & _
                " WITH (NOLOCK) inner join TitleDefinitionDescription dd " & _
                " WITH (NOLOCK) on d.TitleDefinitionType=dd.TitleDefinitionType and d.Item=dd.Item" & _
                " WHERE d.TitleDefinitionType=? and d.UnUsed=0 and d.AssociatedEntity='PRJ'" & _
                " and d.MultiSelect=0 order by name "

                ' The type is the entity name with Code appended: an sEntity of Region queries the
                ' type RegionCode.
                alParamValues.Add(New CPDBParameter("@Entity", DbType.String, sEntity + "Code"))
                ds = objAcc.ExecuteDataSet(sSQL, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                alParamValues.Clear()

                dt = ds.Tables(0)
                ' The blank row goes in at index 0, filled by column position for Item and name.
                dr = dt.NewRow()
                dr(0) = ""
                dr(1) = ""
                dt.Rows.InsertAt(dr, 0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try

            ' ds.Tables(0) is the same table as dt, so the blank row added above is included.
            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Reads distinct project phase codes and descriptions, ordered by description.
        ''' </summary>
        Private Function WFGetProjectPhase() As DataTable

            Dim sSql As String
            Dim ds As New DataSet
            Dim objAcc As DBAccess = Nothing

            Try
                objAcc = New DBAccess

                sSql = "select distinct Code as id, Description as name from ProjectPhase  WITH (NOLOCK) where Deleted=0 order by name"

                ds = objAcc.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try

            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Saves the copy-project configuration of the step and then its phase list, all on the
        ''' caller's transaction.
        ''' </summary>
        Private Sub WFSaveCopyProjectStep(oDbAccess As DBAccess)

            Dim oSql As New Text.StringBuilder(256)
            Dim alParamValues As New ArrayList

            Try

                If structStepDefinition.SourceProjectConfigId.HasValue = False Then
                    ' The new id is written back into structStepDefinition before the insert, so
                    ' the phase rows use it and a second call on the same object takes the update
                    ' path.
                    structStepDefinition.SourceProjectConfigId = Guid.NewGuid

                    With oSql
                        .Append("INSERT INTO WorkflowProcessStepPrjConfig")
                        .Append("           (ProcessStepPrjConfigId,     ")
                        .Append("            ProcessStepId,              ")
                        .Append("            ProjectUDF,                 ")
                        .Append("            ProjectId,                  ")
                        .Append("            AllowModifyPhase,           ")
                        .Append("            CreatedOn,                  ")
                        .Append("            CreatedBy)                  ")
                        .Append("VALUES     (@ProcessStepPrjConfigId,    ")
                        .Append("            @ProcessStepId,             ")
                        .Append("            @ProjectUDF,                ")
                        .Append("            @ProjectId,                 ")
                        .Append("            @AllowModifyPhase,          ")
                        .Append("            getdate(),                  ")
                        .Append("            @CreatedBy)                 ")
                    End With

                    With alParamValues
                        .Add(New CPDBParameter("@ProcessStepPrjConfigId", DbType.Guid, structStepDefinition.SourceProjectConfigId))
                        .Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                        .Add(New CPDBParameter("@ProjectUDF", DbType.String, structStepDefinition.SourceUDF))
                        ' IIf evaluates both branches and returns an Object; with no
                        ' SourceProject, Guid.Empty is stored as ProjectId.
                        .Add(New CPDBParameter("@ProjectId", DbType.Guid, IIf(structStepDefinition.SourceProject.HasValue = False, Guid.Empty, structStepDefinition.SourceProject)))
                        .Add(New CPDBParameter("@AllowModifyPhase", DbType.Boolean, structStepDefinition.AllowAddPhase))
                        .Add(New CPDBParameter("@CreatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))

                        oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                    End With
                    SaveProjectPhases(oDbAccess, False)
                Else
                    With oSql
                        .Append("Update WorkflowProcessStepPrjConfig                            ")
                        .Append("SET    ProjectUDF = @ProjectUDF,                               ")
                        .Append("       ProjectId = @ProjectId,                                 ")
                        .Append("       AllowModifyPhase = @AllowModifyPhase,                   ")
                        .Append("       UpdatedOn = getdate(),                                  ")
                        .Append("       UpdatedBy = @UpdatedBy,                                 ")
                        ' The update also sets Deleted to 0x0, reviving a configuration that
                        ' DeleteStep had retired.
                        .Append("       Deleted = 0x0                                           ")
                        .Append("WHERE  ProcessStepPrjConfigId = @ProcessStepPrjConfigId        ")
                    End With

                    With alParamValues
                        .Add(New CPDBParameter("@ProjectUDF", DbType.String, structStepDefinition.SourceUDF))
                        .Add(New CPDBParameter("@ProjectId", DbType.Guid, IIf(structStepDefinition.SourceProject.HasValue = False, Guid.Empty, structStepDefinition.SourceProject)))
                        .Add(New CPDBParameter("@AllowModifyPhase", DbType.Boolean, structStepDefinition.AllowAddPhase))
                        .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))
                        .Add(New CPDBParameter("@ProcessStepPrjConfigId", DbType.Guid, structStepDefinition.SourceProjectConfigId))
                        oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0)
                    End With
                    ' True tells SaveProjectPhases that phase rows may already exist for this
                    ' configuration.
                    SaveProjectPhases(oDbAccess, True)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

        ''' <summary>
        ''' Writes the ProjectPhase list for structStepDefinition.SourceProjectConfigId: plain
        ''' inserts for a new configuration, or retire-all then revive-or-insert for an existing
        ''' one. ProjectPhase must be non-Nothing.
        ''' </summary>
        Private Sub SaveProjectPhases(oDbAccess As DBAccess, bExist As Boolean)

            Dim oSql As New Text.StringBuilder(256)
            ' Dim with As New on two names gives each name its own new StringBuilder.
            Dim oInsert, oUpdate As New Text.StringBuilder(256)
            Dim alParamValues As New ArrayList

            Try

                With oInsert
                    .Append("Insert into WorkflowProcessStepPrjPhase")
                    .Append("           (ProcessStepPrjPhaseId,     ")
                    .Append("            ProcessStepPrjConfigId,    ")
                    .Append("            ProjectPhaseId,            ")
                    .Append("            CreatedBy,                 ")
                    .Append("            CreatedOn)                 ")
                    .Append("values     (newId(),                   ")
                    .Append("            @ProcessStepPrjConfigId,   ")
                    .Append("            @ProjectPhaseId,           ")
                    .Append("            @CreatedBy,                ")
                    .Append("            getdate())                 ")
                End With

                With oSql
                    .Append("UPDATE WorkflowProcessStepPrjPhase                          ")
                    .Append("SET    Deleted = 0x0                                        ")
                    .Append("WHERE  ProjectPhaseId = @ProjectPhaseId                     ")
                    .Append("       and ProcessStepPrjConfigId = @ProcessStepPrjConfigId ")
                End With

                ' A new configuration has no phase rows yet, so each listed phase is simply
                ' inserted.
                If bExist = False Then
                    For Each deProjPhase In structStepDefinition.ProjectPhase
                        With alParamValues
                            .Clear()
                            .Add(New CPDBParameter("@ProcessStepPrjConfigId", DbType.Guid, structStepDefinition.SourceProjectConfigId))
                            .Add(New CPDBParameter("@ProjectPhaseId", DbType.Guid, deProjPhase.Phase))
                            .Add(New CPDBParameter("@CreatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))
                            oDbAccess.ExecuteWithTran(oInsert.ToString(), alParamValues, CommandType.Text, 0)
                        End With
                    Next
                Else
                    With oUpdate
                        .Append("UPDATE WorkflowProcessStepPrjPhase SET Deleted=0X1 where ProcessStepPrjConfigId=@ProcessStepPrjConfigId")
                    End With
                    With alParamValues
                        .Add(New CPDBParameter("@ProcessStepPrjConfigId", DbType.Guid, structStepDefinition.SourceProjectConfigId))
                    End With
                    ' alParamValues is still empty at this point, so it holds only the
                    ' configuration id for this statement.
                    oDbAccess.ExecuteWithTran(oUpdate.ToString(), alParamValues, CommandType.Text, 0)

                    For Each deProjPhase In structStepDefinition.ProjectPhase
                        With alParamValues
                            .Clear()
                            .Add(New CPDBParameter("@ProjectPhaseId", DbType.Guid, deProjPhase.Phase))
                            .Add(New CPDBParameter("@ProcessStepPrjConfigId", DbType.Guid, structStepDefinition.SourceProjectConfigId))
                            ' Example: with rows for P1 and P2 and a list of P2 and P3, P1 stays
                            ' retired, P2 is revived here, and P3 matches no row, so it is
                            ' inserted.
                            If oDbAccess.ExecuteWithTran(oSql.ToString(), alParamValues, CommandType.Text, 0) = 0 Then
                                alParamValues.Clear()
                                .Add(New CPDBParameter("@ProcessStepPrjConfigId", DbType.Guid, structStepDefinition.SourceProjectConfigId))
                                .Add(New CPDBParameter("@ProjectPhaseId", DbType.Guid, deProjPhase.Phase))
                                .Add(New CPDBParameter("@CreatedBy", DbType.Guid, GetGUID(structStepDefinition.ResourceId)))
                                oDbAccess.ExecuteWithTran(oInsert.ToString(), alParamValues, CommandType.Text, 0)
                            End If
                        End With
                    Next
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

        ''' <summary>
        ''' Reads the copy-project configuration of the step with its project and customer details.
        ''' </summary>
        Private Function WFGetCopyProjectStep() As DataTable

            Dim sSql As String
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList

            Try
                objAcc = New DBAccess

                ' Both joins are outer, so a configuration without a matching project still comes
                ' back; isnull then reports ProjDeleted as 1, as for a ProjectId of Guid.Empty.
                sSql = "SELECT c.ProcessStepPrjConfigId, c.ProjectUDF, c.ProjectId, c.AllowModifyPhase, p.CustomerId, p.EngagementId, cc.Name,isnull(p.Deleted,1) as ProjDeleted From WorkflowProcessStepPrjConfig c " & _
                    " WITH (NOLOCK) left outer join Project p  WITH (NOLOCK) on p.ProjectId=c.ProjectId left outer join Customer cc  WITH (NOLOCK) on p.CustomerId=cc.CustomerId" & _
                    " WHERE ProcessStepId=?"

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                ds = objAcc.ExecuteDataSet(sSql, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                alParamValues.Clear()

                dt = ds.Tables(0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not ds Is Nothing Then

                    ds.Dispose()
                    ds = Nothing

                End If

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try

            Return dt

        End Function

        ''' <summary>
        ''' Lists the phase ids attached to the step's live copy-project configuration.
        ''' </summary>
        Private Function WFGetCopyProjectPhases(bWantAllDeleted As Boolean) As DataTable

            Dim sSql As String
            Dim ds As New DataSet
            Dim objAcc As DBAccess = Nothing
            Dim alParamValues As New ArrayList
            Dim dt As New DataTable

            Try
                objAcc = New DBAccess

                ' distinct keeps one row per phase even when several phase rows name it.
                sSql = "select distinct p.ProjectPhaseId from WorkflowProcessStepPrjPhase p " & _
                       " WITH (NOLOCK) inner join WorkflowProcessStepPrjConfig c " & _
                       " WITH (NOLOCK) on c.ProcessStepPrjConfigId=p.ProcessStepPrjConfigId and c.Deleted=0 and  c.ProcessStepId =? "

                ' The WHERE follows the join's ON conditions; with bWantAllDeleted True, phase
                ' rows marked deleted are returned too.
                If bWantAllDeleted = False Then
                    sSql += " where p.Deleted=0 "
                End If

                alParamValues.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, GetGUID(structStepDefinition.ProcessStepId)))
                ds = objAcc.ExecuteDataSet(sSql, alParamValues, CommandType.Text, MissingSchemaAction.Add, 0)
                alParamValues.Clear()
                dt = ds.Tables(0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not ds Is Nothing Then

                    ds.Dispose()
                    ds = Nothing

                End If

                If Not objAcc Is Nothing Then

                    objAcc.ReleaseObjects()
                    objAcc = Nothing

                End If

            End Try
            Return dt

        End Function

#End Region
#End Region

    End Class

End Namespace
