' Writes audit records for workflow process instances and their steps, and history rows for
' requests, projected resources and opportunities. Each public WF method calls one private builder
' inside a Try that rethrows any failure as a plain Exception, with the original exception as its
' inner exception. The step and process builders load an EntryInfo through Log.Entry, append
' tagged segments to a pipe-delimited trace, fill a LogItem and pass it to Entry.Add. The history
' builders instead look up identifiers through Request and insert rows through DBAccess with
' positional parameters. All of them share sConnString and sProviderString to pick the database,
' along with the server time and the localized strings read once by the constructor. StartTime
' must be set before writing any of the step logs that read it.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Web
Imports System.Collections

Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Core
Imports Albezo.Workflow.Entity

Namespace Workflow.ProcessInstance
''' <summary>
''' Each instance reads the server clock once while it is constructed, so every item written through
''' the same instance carries that one CreatedOn value, however long the instance lives.
''' </summary>
Public Class ProcessLog

#Region " class-level CP variables"

    ''' <summary>
    ''' Filled from oGlobal right after CP_SetLocale in each constructor; msLangId and msCodeId
    ''' choose the language and code set for the GetStrings call.
    ''' </summary>
    Protected msCodeId As String
    Protected msLangId As String
    Protected msLCID As String

#End Region

#Region " Type-Level private variables"
    ''' <summary>
    ''' Set only when a constructor runs inside an HTTP request; outside one it stays Nothing and
    ''' the locale comes from the current culture instead.
    ''' </summary>
    Private _oReq As HttpRequest

#End Region

#Region "internal variables"
    ''' <summary>
    ''' Created by each constructor, with or without explicit connection details, and used there to
    ''' set the locale and to load the localized strings into hColStrings.
    ''' </summary>
    Protected oGlobal As CommonServices.Globalization
    ''' <summary>
    ''' Database server time taken by GetDate at construction, not the local clock, and written as
    ''' CreatedOn on every LogItem. Because it is public, a caller may overwrite it later, which
    ''' changes CreatedOn on later items but not CurrentDate, since that copy is taken only once in
    ''' the constructor.
    ''' </summary>
    Public CreatedOn As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Copied from CreatedOn by each constructor once CreatedOn has been read from the database
    ''' server. It is private and nothing else in this class reassigns it.
    ''' </summary>
    Private CurrentDate As DateTime = CreatedOn
    ''' <summary>
    ''' Public and never assigned in this class, so it keeps the default Date value unless the
    ''' caller sets it. The state, decision, notification, upload, both survey and approval step
    ''' logs copy it into LogItem.StartTime.
    ''' </summary>
    Public StartTime As DateTime
    ''' <summary>
    ''' Hashtable returned by GetStrings for the two tag keys requested in the constructor. Later
    ''' code indexes it with the literal keys "92874" and "64475", which must match the constants
    ''' passed at construction. A missing key yields Nothing, which String.Format renders as an
    ''' empty string.
    ''' </summary>
    Protected hColStrings As Hashtable


#End Region

#Region "Instance properties"

    ''' <summary>
    ''' Empty means every helper here uses the parameterless DBAccess, Entry, Request or
    ''' ProcessStepInstance, and so whatever default connection those classes resolve. Any other
    ''' value is copied into those objects before they query. The second constructor sets it before
    ''' GetDate runs, so the initial server time comes from the same database.
    ''' </summary>
    Public sConnString As String = String.Empty
    ''' <summary>
    ''' Passed along with sConnString to DBAccess and the helper objects, but only when sConnString
    ''' is not empty; on its own it has no effect.
    ''' </summary>
    Public sProviderString As String = "SqlClient"
    ''' <summary>
    ''' Timeout handed to each ExecuteNonQuery and ExecuteReader call in this class; GetDate passes
    ''' 0 instead of this value.
    ''' </summary>
    Public iCommandTimeOut As Integer = 30

#End Region

#Region "constructors"
    ''' <summary>
    ''' Builds an instance against the default connection: sConnString stays empty, so GetDate uses
    ''' the parameterless DBAccess.
    ''' </summary>
    Public Sub New()
        oGlobal = New CommonServices.Globalization

        ' Keys for the two localized strings this class needs; hColStrings is later read with the
        ' same literal values.
        Const PUBLIC_COMMENT_TAG As String = "92874"
        Const CUSTOMER_TAG As String = "64475"

        With oGlobal
            ' HttpContext.Current is Nothing outside a web request, for example in a service or
            ' test host, so the locale falls back to the current culture name, such as "en-US".
            If HttpContext.Current IsNot Nothing Then
                _oReq = HttpContext.Current.Request
                ' Passes the raw Accept-Language header value, which may list several languages or
                ' be absent; how it is interpreted is up to CP_SetLocale.
                .CP_SetLocale(_oReq.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
            Else
                .CP_SetLocale(System.Globalization.CultureInfo.CurrentCulture().Name)
            End If

            ' These three must be read after CP_SetLocale, because they reflect the locale it has
            ' just chosen.
            msLangId = .LangId
            msCodeId = .CodeId
            msLCID = .usrLCID

            ' Loads only the two requested tags, in the chosen language and code set; the
            ' Hashtable is kept for the life of the instance.
            hColStrings = .GetStrings(msLangId, msCodeId, New String() {PUBLIC_COMMENT_TAG, CUSTOMER_TAG})

        End With
        ' Reads the database server's clock once, and an exception from GetDate propagates out of
        ' the constructor. The CurrentDate field initializer ran before the constructor body and
        ' captured DateTime.MinValue, which is why the copy follows here.
        CreatedOn = GetDate()
        CurrentDate = CreatedOn
    End Sub

    ''' <summary>
    ''' Builds an instance bound to a given connection string; the optional provider name goes to
    ''' the Globalization constructor together with that connection string.
    ''' </summary>
    Public Sub New(sConnectString As String, Optional sProviderString As String = "SqlClient")
        Const PUBLIC_COMMENT_TAG As String = "92874"
        Const CUSTOMER_TAG As String = "64475"

        ' Must be set before GetDate below; otherwise the server time would be read through the
        ' default connection.
        Me.sConnString = sConnectString
        ' Unlike the parameterless constructor, Globalization here receives the provider, the
        ' connection string and the literal "PSA".
        oGlobal = New CommonServices.Globalization(sProviderString, sConnString, "PSA")

        With oGlobal
            If HttpContext.Current IsNot Nothing Then
                _oReq = HttpContext.Current.Request
                .CP_SetLocale(_oReq.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
            Else
                .CP_SetLocale(System.Globalization.CultureInfo.CurrentCulture().Name)
            End If

            msLangId = .LangId
            msCodeId = .CodeId
            msLCID = .usrLCID

            hColStrings = .GetStrings(msLangId, msCodeId, New String() {PUBLIC_COMMENT_TAG, CUSTOMER_TAG})

        End With

        ' Same server-time read as in the other constructor, now through the explicit connection.
        CreatedOn = GetDate()
        CurrentDate = CreatedOn
    End Sub

#End Region

    ''' <summary>
    ''' Every public WF method follows this pattern: it calls one private builder and rethrows any
    ''' exception as a new System.Exception with the same message and the original as
    ''' InnerException. Callers can therefore only catch Exception and must inspect InnerException
    ''' for the specific type. This one writes a process-level creation record attributed to a plain
    ''' resource id rather than a token.
    ''' </summary>
    Public Sub WFCreateProcessInstanceLog(strResourceID As String, sProcessInstanceId As String)
        Try
            CreateProcessInstanceLog(strResourceID, sProcessInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs a step becoming active; besides the log details, the step's participant is read from
    ''' its step instance.
    ''' </summary>
    Public Sub WFCreateSetActiveLog(oToken As SecurityToken, processStepID As String)
        Try
            CreateSetActiveLog(oToken, processStepID)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Single-step skip log; the list overload below writes one of these per element.
    ''' </summary>
    Public Sub WFCreateSetSkipLog(oToken As SecurityToken, processStepID As String)
        Try
            CreateSetSkipLog(oToken, processStepID)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one skip entry per element, in list order, and an empty list writes nothing. Each
    ''' element is converted to String through the For Each variable. If one step fails, the entries
    ''' already written for earlier steps stay, later steps are not attempted, and the exception is
    ''' rethrown wrapped.
    ''' </summary>
    Public Sub WFCreateSetSkipLog(oToken As SecurityToken, arrProcessStepID As ArrayList)
        Dim sProcessStepID As String = String.Empty
        Try
            For Each sProcessStepID In arrProcessStepID
                CreateSetSkipLog(oToken, sProcessStepID)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same per-element loop as the skip overload, but each cancellation is attributed to a
    ''' resource id string; a failure stops the loop after the entries already written.
    ''' </summary>
    Public Sub WFCreateSetCancelLog(strResourceID As String, arrProcessStepID As ArrayList)
        Dim sProcessStepID As String = String.Empty
        Try
            For Each sProcessStepID In arrProcessStepID
                CreateSetCancelLog(strResourceID, sProcessStepID)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels at process level: the entry is keyed by process instance id and carries a braced
    ''' empty step id.
    ''' </summary>
    Public Sub WFCreateSetCancelProcessDefLog(strResourceID As String, sProcessInstanceId As String)
        Try
            CreateSetCancelProcessDefLog(strResourceID, sProcessInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Process-level reset entry attributed to the token's resource.
    ''' </summary>
    Public Sub WFCreateResetProcessLog(oToken As SecurityToken, sProcessInstanceId As String)
        Try
            CreateResetProcessLog(oToken, sProcessInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Like the process reset, but recorded as a state reset with Type 1.
    ''' </summary>
    Public Sub WFCreateResetStateLog(oToken As SecurityToken, sProcessInstanceId As String)
        Try
            CreateResetStateLog(oToken, sProcessInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes all approval details through unchanged; the status comparison and the name lookups
    ''' happen in CreateApprovalStepLog.
    ''' </summary>
    Public Sub WFCreateApprovalStepLog(oToken As SecurityToken, sProcessStepInstanceId As String, sIniStatus As String, strInitParticipant As String, sStatus As String, sComment As String, sAssignedResourceID As String)
        Try
            CreateApprovalStepLog(oToken, sProcessStepInstanceId, sIniStatus, strInitParticipant, sStatus, sComment, sAssignedResourceID)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Step-level upload entry that records the acting resource's name as well as its id.
    ''' </summary>
    Public Sub WFCreateUploadStepLog(oToken As SecurityToken, sStepInstanceId As String)
        Try
            CreateUploadStepLog(oToken, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Step-level survey entry attributed to the token's resource, with State "UAS".
    ''' </summary>
    Public Sub WFCreateUserSurveyStepLog(oToken As SecurityToken, sStepInstanceId As String)
        Try
            CreateUserSurveyStepLog(oToken, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Step-level survey entry attributed to the token's resource, with State "SAS".
    ''' </summary>
    Public Sub WFCreateSystemSurveyStepLog(oToken As SecurityToken, sStepInstanceId As String)
        Try
            CreateSystemSurveyStepLog(oToken, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' System-attributed notification step entry; StartTime comes from the StartTime field.
    ''' </summary>
    Public Sub WFCreateNotificationStepLog(oToken As SecurityToken, sStepInstanceId As String)
        Try
            CreateNotificationStepLog(oToken, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' System-attributed decision step entry; StartTime comes from the StartTime field.
    ''' </summary>
    Public Sub WFCreateDecisionStepLog(oToken As SecurityToken, sStepInstanceId As String)
        Try
            CreateDecisionStepLog(oToken, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' WFfieldCode is the code whose display name getEntityState resolves for the step's entity and
    ''' field.
    ''' </summary>
    Public Sub WFCreateStateStepLog(oToken As SecurityToken, sStepInstanceId As String, WFfieldCode As String)
        Try
            CreateStateStepLog(oToken, sStepInstanceId, WFfieldCode)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' System-attributed entry for a logic-execution step.
    ''' </summary>
    Public Sub WFCreateLogicExecStepLog(oToken As SecurityToken, sStepInstanceId As String)
        Try
            CreateLogicExecStepLog(oToken, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' System-attributed entry for a copy-project step.
    ''' </summary>
    Public Sub WFCreateCopyProjectStepLog(oToken As SecurityToken, sStepInstanceID As String)
        Try
            CreateCopyProjectStepLog(oToken, sStepInstanceID)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' strTrace defaults to empty, which makes CreateRequestHistoryLog compose the trace itself; a
    ''' non-empty value is stored verbatim instead. Passing Nothing fails at the length check.
    ''' </summary>
    Public Sub WFCreateRequestHistoryLog(oToken As SecurityToken, oEntryInfo As Albezo.Workflow.Log.Entry.EntryInfo, FieldCode As String, Optional strTrace As String = "")
        Try
            CreateRequestHistoryLog(oToken, oEntryInfo, FieldCode, strTrace)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes nothing unless the opportunity has history tracking enabled.
    ''' </summary>
    Public Sub WFCreateOpportunityHistoryLog(oToken As SecurityToken, oEntryInfo As Albezo.Workflow.Log.Entry.EntryInfo, FieldCode As String)
        Try
            CreateOpportunityHistoryLog(oToken, oEntryInfo, FieldCode)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the Log variant, this takes the entity, field and entity id directly instead of an
    ''' EntryInfo.
    ''' </summary>
    Public Sub WFCreateRequestHistory(oToken As SecurityToken, strEntity As String, strField As String, strEntityId As String, strFieldCode As String)
        Try
            CreateRequestHistory(oToken, strEntity, strField, strEntityId, strFieldCode)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps InsertResourceRequestHistoryLog; its Boolean result is discarded here.
    ''' </summary>
    Public Sub WFCreateResourceRequestHistoryLog(oToken As SecurityToken, sRequestId As String, sResourceId As String, FieldCode As String)
        Try
            InsertResourceRequestHistoryLog(oToken, sRequestId, sResourceId, FieldCode)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' sStepStatus is the new status code for the step identified by sStepInstanceId.
    ''' </summary>
    Public Sub WFCreateChangeStepStatusLog(oToken As SecurityToken, sStepStatus As String, sStepInstanceId As String)
        Try
            CreateChangeStepStatusLog(oToken, sStepStatus, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a detected infinite loop against the step.
    ''' </summary>
    Public Sub WFCreateInfiniteLoopLog(oToken As SecurityToken, sStepInstanceId As String)
        Try
            CreateInfiniteLoopLog(oToken, sStepInstanceId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' sErrorMsg becomes the item's Description exactly as given.
    ''' </summary>
    Public Sub WFCreateErrorLog(oToken As SecurityToken, sStepInstanceId As String, sErrorMsg As String)
        Try
            CreateErrorLog(oToken, sStepInstanceId, sErrorMsg)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs against a state definition and an entity, with no process or step.
    ''' </summary>
    Public Sub WFCreateStateLog(oToken As SecurityToken, sStateDefinitionId As String, sEntityId As String)
        Try
            CreateStateLog(oToken, sStateDefinitionId, sEntityId)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the step builders, this loads details by state definition id, so only the field,
    ''' state definition name, step state description and entity are taken from EntryInfo. Each
    ''' trace segment has the form tag|2||value|1||; for example, a Field value of Status gives
    ''' "96781|2||Status|1||".
    ''' </summary>
    Private Sub CreateStateLog(oToken As SecurityToken, sStateDefinitionId As String, sEntityId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        Dim sTrace As New System.Text.StringBuilder

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        ' GetLogDetailInfoStateDefinition replaces the empty EntryInfo created above.
        oEntryInfo = oLogEntry.GetLogDetailInfoStateDefinition(sStateDefinitionId)

        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .Field = oEntryInfo.Field
            .StateDefName = oEntryInfo.StateDefinitionName
            .StateDefinitionId = sStateDefinitionId
            ' No process or step exists for this entry, so both ids are the empty GUID in
            ' Guid.ToString's default format, without braces, unlike the braced literal used for
            ' CreatedBy and StepId elsewhere.
            .WFProcessId = System.Guid.Empty.ToString
            .StepId = System.Guid.Empty.ToString
            .EntityID = sEntityId
            .Entity = oEntryInfo.Entity
            .State = String.Empty
            .Trace = sTrace.ToString()
            .Description = String.Empty
            ' CreatedOn is the construction-time server value; this builder sets neither
            ' ActionPerformedOn nor StartTime.
            .CreatedOn = CreatedOn
            .CreatedBy = oToken.ResourceId
        End With
        ' Entry.Add receives the acting resource id separately from CreatedBy; here the two are
        ' the same value.
        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Step-level error entry. Its first trace segment comes from a fresh GetDate call, a second
    ''' server round trip, rather than from the step's update time used by the other step builders.
    ''' ActionPerformedOn uses CurrentDate from construction.
    ''' </summary>
    Private Sub CreateErrorLog(oToken As SecurityToken, sStepInstanceId As String, sErrorMsg As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim procStepInstanceDetail As New ProcessStepInstance
        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        Dim sTrace As New System.Text.StringBuilder

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
            procStepInstanceDetail.sConnString = sConnString
            procStepInstanceDetail.sProviderString = sProviderString
        End If


        ' GetLogDetailInfo supplies, by step instance id, the process, state definition, step and
        ' entity values copied into the item below.
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        ' GetDate().ToString() formats with the current culture, so the stored text depends on the
        ' locale of the running process.
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", GetDate().ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = sErrorMsg
            .Type = 0
            .Trace = sTrace.ToString()
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            ' Uses the same "INF" State as the infinite-loop entry; the two entries differ by
            ' Description, which here is the caller's message.
            .State = "INF"
            ' CurrentDate is fixed at construction; it is used here rather than the step's update
            ' time.
            .ActionPerformedOn = CurrentDate
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Step-level entry with a fixed Description token; the trace starts from the step's formatted
    ''' update time held in strStepUpdatedOn.
    ''' </summary>
    Private Sub CreateInfiniteLoopLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        Dim sTrace As New System.Text.StringBuilder

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If


        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            ' Description is a token in the |3||tag|3|| form rather than free text; the other
            ' fixed descriptions in this class use the same form.
            .Description = "|3||99996|3||"
            .Type = 0
            .Trace = sTrace.ToString()
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .State = "INF"
            ' an infinite loop does not disable the logic; with more than one infinite loop detected, logs without ActionPerformedOn were not shown by the audit log button for the entity
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Records a step status change made by the system. CreatedBy is the braced empty GUID, yet the
    ''' entry is added under the token's resource id. In place of the current step state
    ''' description, the trace carries the resolved name of the new status.
    ''' </summary>
    Private Sub CreateChangeStepStatusLog(oToken As SecurityToken, sStepStatus As String, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim procStepInstanceDetail As New ProcessStepInstance
        Dim sProcessStatus As String

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
            procStepInstanceDetail.sConnString = sConnString
            procStepInstanceDetail.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder

        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))

        ' GetProcessStatus maps a status code and a step type to a display name. A Nothing result
        ' becomes an empty string, so the trace segment and StatusChangedTo still get a value. A
        ' Nothing sStepStatus throws here.
        sProcessStatus = procStepInstanceDetail.GetProcessStatus(sStepStatus.Trim(), oEntryInfo.StepType)
        If sProcessStatus Is Nothing Then
            sProcessStatus = ""
        End If
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96788", sProcessStatus))

        With oLogItem
            .CreatedBy = "{00000000-0000-0000-0000-000000000000}"
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||90616|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            ' State keeps any surrounding spaces of sStepStatus, which only the lookup above
            ' trims; for example, " esc" is looked up as "esc" and stored as " ESC".
            .State = sStepStatus.ToUpper()
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .StatusChangedTo = sProcessStatus
            ' The step's update time serves as the action time because the status change is
            ' recorded on the step row.
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn

            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Writes one RequestHistory row for the request tied to strEntityId. The trace has a single
    ''' segment: the localized label loaded for key 92874, then the display name that getEntityState
    ''' finds for strFieldCode in the lookup for strEntity and strField. The row's Status is
    ''' strFieldCode and its Details is CurrentDate as text.
    ''' </summary>
    Private Sub CreateRequestHistory(oToken As SecurityToken, strEntity As String, strField As String, strEntityId As String, strFieldCode As String)

        Dim oRequestHistory As Request.RequestHistory = New Request.RequestHistory
        Dim oRequest As New Request

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oRequest.sConnString = sConnString
            oRequest.sProviderString = sProviderString
        End If

        ' GetRequestHistoryInfo supplies the request, customer, engagement and resource ids for
        ' the row; it replaces the instance created above.
        oRequestHistory = oRequest.GetRequestHistoryInfo(oToken, strEntityId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", hColStrings("92874"), getEntityState(strEntity, strField, strFieldCode)))
        ' Passes False for PublicComment and CurrentDate, a DateTime, as HistoryDate;
        ' InsertRequestHistory turns it into text for Details.
        InsertRequestHistory(oRequestHistory.requestID, oRequestHistory.customerID, oRequestHistory.engagementID, sTrace.ToString(), False, CurrentDate, oRequestHistory.resourceID, strFieldCode)

    End Sub

    ''' <summary>
    ''' Writes the same row as CreateRequestHistory, but the entity, field and entity id come from
    ''' oEntryInfo, and a trace from the caller can replace the composed one.
    ''' </summary>
    Private Sub CreateRequestHistoryLog(oToken As SecurityToken, oEntryInfo As Albezo.Workflow.Log.Entry.EntryInfo, FieldCode As String, Optional sTrace As String = "")

        Dim oRequestHistory As Request.RequestHistory = New Request.RequestHistory
        Dim oRequest As New Request

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oRequest.sConnString = sConnString
            oRequest.sProviderString = sProviderString
        End If

        oRequestHistory = oRequest.GetRequestHistoryInfo(oToken, oEntryInfo.EntityID)

        Dim sAuditTrace As New System.Text.StringBuilder
        ' A caller's trace is stored as given, with an empty Details; only the composed trace
        ' records CurrentDate. For example, sTrace "X" stores Trace "X" and Details "".
        If sTrace.Length > 0 Then
            sAuditTrace.Append(sTrace)
            InsertRequestHistory(oRequestHistory.requestID, oRequestHistory.customerID, oRequestHistory.engagementID, sAuditTrace.ToString(), False, "", oRequestHistory.resourceID, FieldCode)
        Else
            sAuditTrace.Append(String.Format("{0}|2||{1}|1||", hColStrings("92874"), getEntityState(oEntryInfo.Entity, oEntryInfo.Field, FieldCode)))
            InsertRequestHistory(oRequestHistory.requestID, oRequestHistory.customerID, oRequestHistory.engagementID, sAuditTrace.ToString(), False, CurrentDate, oRequestHistory.resourceID, FieldCode)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the opportunity by the entry's entity id. Only when CustomerHistoryTracking is set
    ''' does it write a CustomerHistory row, whose trace holds the opportunity name under key 64475
    ''' and the resolved field value under key 92874. When tracking is off, nothing is written and
    ''' no error is raised.
    ''' </summary>
    Private Sub CreateOpportunityHistoryLog(oToken As SecurityToken, oEntryInfo As Albezo.Workflow.Log.Entry.EntryInfo, FieldCode As String)

        Dim oOpportunityHistory As Request.OpportunityHistory = New Request.OpportunityHistory
        Dim oRequest As New Request

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oRequest.sConnString = sConnString
            oRequest.sProviderString = sProviderString
        End If

        oOpportunityHistory = oRequest.GetOpportunityHistoryInfo(oToken, oEntryInfo.EntityID)

        Dim sTrace As New System.Text.StringBuilder
        If oOpportunityHistory.CustomerHistoryTracking Then
            sTrace.Append(String.Format("{0}|2||{1}|1||", hColStrings("64475"), oOpportunityHistory.name))
            sTrace.Append(String.Format("{0}|2||{1}", hColStrings("92874"), getEntityState(oEntryInfo.Entity, oEntryInfo.Field, FieldCode)))
            InsertOpportunityHistory(oOpportunityHistory.opportunityID, oOpportunityHistory.customerID, sTrace.ToString(), oOpportunityHistory.UpdatebyID)
        End If

    End Sub

    ''' <summary>
    ''' Inserts one ProjectedResourcesHistory row. The statement uses positional ? placeholders, so
    ''' the three parameters must be added in the same order as those placeholders. The history id
    ''' and the creation time come from newid() and getdate() on the server. It returns True
    ''' whenever no exception occurs, so a failed insert throws rather than returning False.
    ''' </summary>
    Private Function InsertResourceRequestHistoryLog(oToken As SecurityToken, sRequestId As String, sResourceId As String, FieldCode As String) As Boolean
        Dim sbData As New StringBuilder
        Dim oDB As DBAccess = Nothing
        Dim paramList As New ArrayList

        Try
            ' String.Compare ranks Nothing below an empty string, so a Nothing sConnString reaches
            ' DBAccess's two-argument constructor here. The sConnString <> "" checks in the
            ' builders treat Nothing as empty instead.
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            sbData.Append("INSERT INTO ProjectedResourcesHistory (RequestId, RequestHistoryId, Status, CreatedOn, CreatedBy) VALUES (?,newid(),?,getdate(),?)")

            paramList.Add(New CPDBParameter("@RequestId", DbType.Guid, Utility.GetGUID(sRequestId)))
            paramList.Add(New CPDBParameter("@Status", DbType.String, FieldCode))
            paramList.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))

            ' The returned row count is kept only in i; the function's result does not depend on
            ' it.
            Dim i As Integer = oDB.ExecuteNonQuery(sbData.ToString(), paramList, CommandType.Text, iCommandTimeOut)
            paramList.Clear()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            ' ReleaseObjects runs on success and on failure alike; oDB is Nothing only if the
            ' DBAccess constructor itself threw.
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
            sbData = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Inserts one RequestHistory row with nine positional parameters, added in placeholder order.
    ''' RequestHistoryId is a new client-side GUID, and CreatedOn is the server's getDate().
    ''' HistoryDate and RequestStatus are typed Object, so callers can pass either a DateTime or a
    ''' string.
    ''' </summary>
    Private Function InsertRequestHistory(strRequestId As String, strCustomerId As String, strEngagementId As String, strTraceMsg As String, ByVal bAvailable2Portal As Boolean, ByVal HistoryDate As Object, ResourceId As String, RequestStatus As Object) As Boolean
        Dim sbData As New StringBuilder
        Dim oDB As DBAccess = Nothing
        Dim paramList As New ArrayList

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            sbData.Append("INSERT INTO RequestHistory (RequestId, CustomerId, EngagementId, RequestHistoryId, Trace, PublicComment, Details, CreatedOn, CreatedBy, Status) " & _
                      "VALUES (?,?,?,?,?,?,?,getDate(),?,?)")

            ' Compares the string forms of HistoryDate and DateTime.MinValue under late binding. A
            ' MinValue date, such as the default Date that GetDate returns when its query yields
            ' Nothing, is stored as an empty Details. A string argument such as "" does not match
            ' and is kept as it is.
            If String.Compare(HistoryDate, DateTime.MinValue) = 0 Then
                HistoryDate = ""
            End If

            paramList.Add(New CPDBParameter("@RequestId", DbType.Guid, Utility.GetGUID(strRequestId)))
            paramList.Add(New CPDBParameter("@CustomerId", DbType.Guid, Utility.GetGUID(strCustomerId)))
            paramList.Add(New CPDBParameter("@EngagementId", DbType.Guid, Utility.GetGUID(strEngagementId)))
            paramList.Add(New CPDBParameter("@RequestHistoryId", DbType.Guid, Utility.GetGUID(Guid.NewGuid().ToString())))
            paramList.Add(New CPDBParameter("@Trace", DbType.String, strTraceMsg))
            paramList.Add(New CPDBParameter("@PublicComment", DbType.Boolean, bAvailable2Portal))
            ' Details receives the date as text in the current culture's format, not as a date
            ' value.
            paramList.Add(New CPDBParameter("@Details", DbType.String, HistoryDate.ToString()))
            paramList.Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(ResourceId)))
            ' Status takes the caller's field code, the same code that was resolved into the
            ' trace.
            paramList.Add(New CPDBParameter("@RequestStatus", DbType.String, RequestStatus))

            Dim i As Integer = oDB.ExecuteNonQuery(sbData.ToString(), paramList, CommandType.Text, iCommandTimeOut)
            paramList.Clear()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
            sbData = Nothing
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Inserts one CustomerHistory row for the opportunity. Filter is the literal 2 in the SQL
    ''' rather than a parameter, so only seven parameters follow, in placeholder order.
    ''' CustomerHistoryType is always "Opportunity" and Comments is always empty here. Returns True
    ''' when no exception occurs.
    ''' </summary>
    Private Function InsertOpportunityHistory(strOpportunityId As String, strCustomerId As String, strTraceMsg As String, UpdatebyId As String) As Boolean
        Dim sbData As New StringBuilder
        Dim oDB As DBAccess = Nothing
        Dim paramList As New ArrayList

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            sbData.Append("INSERT INTO CustomerHistory (CustomerId, HistoryId, ReferenceId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy) Values(?,?,?,?,2,?,?,?)")

            paramList.Add(New CPDBParameter("@CustomerId", DbType.Guid, Utility.GetGUID(strCustomerId)))
            paramList.Add(New CPDBParameter("@HistoryId", DbType.Guid, Utility.GetGUID(Guid.NewGuid().ToString())))
            paramList.Add(New CPDBParameter("@ReferenceId", DbType.Guid, Utility.GetGUID(strOpportunityId)))
            paramList.Add(New CPDBParameter("@CustomerHistoryType", DbType.String, "Opportunity"))
            paramList.Add(New CPDBParameter("@Trace", DbType.String, strTraceMsg))
            paramList.Add(New CPDBParameter("@Comments", DbType.String, String.Empty))
            paramList.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(UpdatebyId)))

            Dim i As Integer = oDB.ExecuteNonQuery(sbData.ToString(), paramList, CommandType.Text, iCommandTimeOut)
            paramList.Clear()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
            sbData = Nothing
        End Try

        Return True

    End Function

    ''' <summary>
    ''' System-attributed entry, with the braced empty GUID as CreatedBy, for a logic-execution step
    ''' with State "LEX". The step's start and update times come from EntryInfo rather than from the
    ''' StartTime field.
    ''' </summary>
    Private Sub CreateLogicExecStepLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = "{00000000-0000-0000-0000-000000000000}"
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||90609|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "LEX"
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' System-attributed entry for a copy-project step with State "PRJ"; apart from State and
    ''' Description, it is filled with the same fields as the logic-execution entry.
    ''' </summary>
    Private Sub CreateCopyProjectStepLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = "{00000000-0000-0000-0000-000000000000}"
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||70020|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "PRJ"
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub


    ''' <summary>
    ''' State-update step entry with Type 1 and State "STT". It resolves WFfieldCode to a display
    ''' name through getEntityState, appends that name as an extra trace segment and stores it in
    ''' UpdateEntityFieldTo. StartTime comes from the StartTime field, which the caller must have
    ''' set.
    ''' </summary>
    Private Sub CreateStateStepLog(oToken As SecurityToken, sStepInstanceId As String, WFfieldCode As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo

        ' when no step is returned by the StateLogic table to update the state while processing the logic, the step's updated time is '1/1/0001';
        ' in that case the EndTime of the log item is left unset.
        Dim ToCheckEndTimeValue As New DateTime(1, 1, 1, 0, 0, 0)
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        ' getEntityState first fetches the lookup statement and then runs it, so this builder
        ' makes two queries besides GetLogDetailInfo.
        Dim sValue As String = getEntityState(oEntryInfo.Entity, oEntryInfo.Field, WFfieldCode)
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96786", sValue))

        With oLogItem
            .CreatedBy = "{00000000-0000-0000-0000-000000000000}"
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96794|3||"
            ' The state-update entry is the only step entry written with Type 1; the process-level
            ' creation, state-reset and process-cancel entries also use 1.
            .Type = 1
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "STT"
            .StartTime = Me.StartTime
            .CreatedOn = CreatedOn
            ' Equals compares ticks, so only midnight on 1/1/0001 exactly skips EndTime; any other
            ' value, including a later time on that date, is copied.
            If Not (oEntryInfo.StepUpdatedOn).Equals(ToCheckEndTimeValue) Then
                .EndTime = oEntryInfo.StepUpdatedOn
            End If
            .StepType = oEntryInfo.StepType
            ' ActionPerformedOn is copied even when EndTime was skipped, so it may hold the
            ' 1/1/0001 value.
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .UpdateEntityFieldTo = sValue
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub


    ''' <summary>
    ''' System-attributed entry for a decision step with State "DES": StartTime comes from the
    ''' StartTime field, and EndTime and ActionPerformedOn come from the step's update time.
    ''' </summary>
    Private Sub CreateDecisionStepLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = "{00000000-0000-0000-0000-000000000000}"
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96795|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "DES"
            .StartTime = Me.StartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub


    ''' <summary>
    ''' Same shape as the decision entry, but with State "NOT" and its own Description token.
    ''' </summary>
    Private Sub CreateNotificationStepLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = "{00000000-0000-0000-0000-000000000000}"
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96796|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "NOT"
            .StartTime = Me.StartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub


    ''' <summary>
    ''' Entry for an upload done by the token's resource. The resource is named in the trace under
    ''' tag 90241 and in ActionPerformedBy, and CreatedBy is the resource id rather than the empty
    ''' GUID used by system steps.
    ''' </summary>
    Private Sub CreateUploadStepLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        ' getResourceName reads the instance's connection settings itself, so calling it before
        ' the Entry is configured still queries the instance's database.
        Dim strResourceName As String = getResourceName(oToken.ResourceId)

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strResourceName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96797|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "UPL"
            .StartTime = Me.StartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedBy = strResourceName
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Same shape as the upload entry, with State "UAS" and its own Description token.
    ''' </summary>
    Private Sub CreateUserSurveyStepLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim strResourceName As String = getResourceName(oToken.ResourceId)

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strResourceName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||42504|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "UAS"
            .StartTime = Me.StartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedBy = strResourceName
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
            .StateDefinitionId = oEntryInfo.StateDefinitionID
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Same shape as the upload entry, with State "SAS", and still attributed to the token's
    ''' resource.
    ''' </summary>
    Private Sub CreateSystemSurveyStepLog(oToken As SecurityToken, sStepInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim strResourceName As String = getResourceName(oToken.ResourceId)

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(sStepInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strResourceName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = sStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||42505|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "SAS"
            .StartTime = Me.StartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedBy = strResourceName
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Approval-step entry attributed to the token. The trace grows with the situation: status
    ''' names only when the status changed, reassignment details only when an assigned resource is
    ''' given, an escalation target only for ESC, and the comment always, even when empty. Names are
    ''' resolved through ProcessStepInstance.GetResourceName rather than this class's
    ''' getResourceName.
    ''' </summary>
    Private Sub CreateApprovalStepLog(oToken As SecurityToken, sProcessStepInstanceId As String, sIniStatusCode As String, strInitParticipant As String, sStatus As String, sComment As String, sAssignedResourceID As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim oProcStepInstance As New ProcessStepInstance
        Dim strAssignedToName As String = ""
        Dim strActionPerformedBy As String
        Dim sInitStatusMSGName As String = ""
        Dim sStatusMSGName As String = ""
        Dim strEscalateResource As String = ""

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
            oProcStepInstance.sConnString = sConnString
            oProcStepInstance.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        ' Both lookups rely on oLogEntry and oProcStepInstance having received the connection
        ' above whenever one is set.
        oEntryInfo = oLogEntry.GetLogDetailInfo(sProcessStepInstanceId)
        strActionPerformedBy = oProcStepInstance.GetResourceName(oToken.ResourceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strActionPerformedBy))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        ' The comparison ignores case and trims only sStatus. For example, "app" and " APP "
        ' compare equal, so no status segments are written and InitialStatus and StatusChangedTo
        ' stay empty; "" against "APP" differs, so only the new status name is looked up.
        If (String.Compare(sIniStatusCode.ToUpper, sStatus.Trim.ToUpper) <> 0) Then
            ' An empty initial code skips its lookup and leaves its name empty.
            If (sIniStatusCode.ToUpper.Length > 0) Then
                sInitStatusMSGName = oProcStepInstance.GetProcessStatus(sIniStatusCode.ToUpper, oEntryInfo.StepType)
            End If
            If sInitStatusMSGName Is Nothing Then
                sInitStatusMSGName = ""
            End If
            sStatusMSGName = oProcStepInstance.GetProcessStatus(sStatus.Trim, oEntryInfo.StepType)
            If sStatusMSGName Is Nothing Then
                sStatusMSGName = ""
            End If
            sTrace.Append(String.Format("{0}|2||{1}|1||", "96787", sInitStatusMSGName))
            sTrace.Append(String.Format("{0}|2||{1}|1||", "96788", sStatusMSGName))
        End If


        ' Any non-empty sAssignedResourceID counts as a reassignment: both the caller's initial
        ' participant text and the assigned resource's name are appended. A Nothing value throws
        ' here.
        If sAssignedResourceID.Length > 0 Then
            strAssignedToName = oProcStepInstance.GetResourceName(sAssignedResourceID)
            If strAssignedToName Is Nothing Then
                strAssignedToName = ""
            End If
            sTrace.Append(String.Format("{0}|2||{1}|1||", "96789", strInitParticipant))
            sTrace.Append(String.Format("{0}|2||{1}|1||", "96790", strAssignedToName))
        End If

        ' And does not short-circuit, so both conditions are always evaluated. The escalation
        ' target is the same assigned resource, looked up a second time. sStatus is upper-cased
        ' but not trimmed here, so " ESC" does not match.
        If sStatus.ToUpper.CompareTo("ESC") = 0 And sAssignedResourceID.Length > 0 Then
            strEscalateResource = oProcStepInstance.GetResourceName(sAssignedResourceID)
            If strEscalateResource Is Nothing Then
                strEscalateResource = ""
            End If
            sTrace.Append(String.Format("{0}|2||{1}|1||", "96791", strEscalateResource))
        End If

        ' Appended unconditionally, so an empty comment still produces a segment with an empty
        ' value.
        sTrace.Append(String.Format("{0}|2||{1}|1||", "97361", sComment))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = sProcessStepInstanceId
            .WFProcessId = oEntryInfo.ProcessInstanceID
            ' This entry has no fixed Description token; its meaning is carried by State, the
            ' upper-cased status code.
            .Description = ""
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = sStatus.ToUpper()
            .StartTime = Me.StartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedBy = strActionPerformedBy
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .InitialStatus = sInitStatusMSGName
            .StatusChangedTo = sStatusMSGName
            .ReAssignmentTo = strAssignedToName
            .EscalatedTo = strEscalateResource
            .Comment = sComment
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        ' The only builder that passes the whole token to Entry.Add rather than its ResourceId.
        oLogEntry.Add(oToken, oLogItem)

    End Sub

    ''' <summary>
    ''' Process-level reset entry with State "RSS" and Type 1, built from the process instance's
    ''' details. The step id is the braced empty GUID, StartTime is Date.MinValue and EndTime is
    ''' CurrentDate from construction.
    ''' </summary>
    Private Sub CreateResetStateLog(oToken As SecurityToken, sProcessInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        ' Looks up by process instance id, so step fields such as StepName are not used, and the
        ' first trace segment is the instance's creation time.
        oEntryInfo = oLogEntry.GetLogDetailInfoFromProcessInstanceID(sProcessInstanceId)
        Dim strActionPerformedBy As String = getResourceName(oToken.ResourceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strProcessInstanceCreatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strActionPerformedBy))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = "{00000000-0000-0000-0000-000000000000}"
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96798|3||"
            .Type = 1
            .Trace = sTrace.ToString()
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "RSS"
            .StartTime = Date.MinValue
            .EndTime = CurrentDate
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .ActionPerformedBy = strActionPerformedBy
            ' ActionPerformedOn is the process instance's creation time, not the reset time; the
            ' reset time appears only in EndTime.
            .ActionPerformedOn = oEntryInfo.ProcessInstanceCreatedOn
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub


    ''' <summary>
    ''' Process reset entry with State "RSP" and Type 0. It fills fewer fields than the state reset:
    ''' StateDefName, ProcessName and ActionPerformedOn are not set.
    ''' </summary>
    Private Sub CreateResetProcessLog(oToken As SecurityToken, sProcessInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim strActionPerformedBy As String = getResourceName(oToken.ResourceId)

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfoFromProcessInstanceID(sProcessInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strProcessInstanceCreatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strActionPerformedBy))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))

        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = "{00000000-0000-0000-0000-000000000000}"
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96799|3||"
            .Type = 0
            .Trace = sTrace.ToString()
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "RSP"
            .StartTime = Date.MinValue
            .EndTime = CurrentDate
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .ActionPerformedBy = strActionPerformedBy
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Creation entry for a new process instance, with State "CRT" and Type 1, attributed to a
    ''' plain resource id. It records InitiatedOn and InitiatedBy instead of ActionPerformedOn and
    ''' ActionPerformedBy. StartTime is the instance's creation time and EndTime is Date.MinValue.
    ''' </summary>
    Private Sub CreateProcessInstanceLog(strResourceID As String, sProcessInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim strActionPerformedBy As String
        Dim ActionPerformedOn As DateTime
        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfoFromProcessInstanceID(sProcessInstanceId)

        strActionPerformedBy = getResourceName(strResourceID)
        ActionPerformedOn = oEntryInfo.ProcessInstanceCreatedOn

        Dim sTrace As New System.Text.StringBuilder

        ' The first two segments use tags 96792 and 96793, where the reset and cancel entries use
        ' 90238 and 90241.
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96792", oEntryInfo.strProcessInstanceCreatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96793", strActionPerformedBy))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))

        With oLogItem
            .CreatedBy = strResourceID
            .StepId = "{00000000-0000-0000-0000-000000000000}"
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96800|3||"
            .Type = 1
            .Trace = sTrace.ToString()
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "CRT"
            .StartTime = oEntryInfo.ProcessInstanceCreatedOn
            .EndTime = Date.MinValue
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .InitiatedOn = ActionPerformedOn
            .InitiatedBy = strActionPerformedBy
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(strResourceID, oLogItem)

    End Sub


    ''' <summary>
    ''' Process-level cancellation with State "CAN" and Type 1, and a braced empty step id. It
    ''' shares its State with the step-level cancel entry, which uses Type 0 and a real step id.
    ''' </summary>
    Private Sub CreateSetCancelProcessDefLog(strResourceID As String, sProcessInstanceId As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim strActionPerformedBy As String = getResourceName(strResourceID)


        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfoFromProcessInstanceID(sProcessInstanceId)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strProcessInstanceCreatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strActionPerformedBy))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))

        With oLogItem
            .CreatedBy = strResourceID
            .StepId = "{00000000-0000-0000-0000-000000000000}"
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96801|3||"
            .Type = 1
            .Trace = sTrace.ToString()
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "CAN"
            .StartTime = Date.MinValue
            .EndTime = CurrentDate
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedBy = strActionPerformedBy
            .ActionPerformedOn = oEntryInfo.ProcessInstanceCreatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(strResourceID, oLogItem)

    End Sub

    ''' <summary>
    ''' Step-level cancellation attributed to a resource id. The id goes into CreatedBy and into
    ''' Entry.Add, and its resolved name into ActionPerformedBy and the trace.
    ''' </summary>
    Private Sub CreateSetCancelLog(strResourceID As String, processStepID As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim strActionPerformedBy As String = getResourceName(strResourceID)

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(processStepID)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90241", strActionPerformedBy))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))


        With oLogItem
            .CreatedBy = strResourceID
            .StepId = processStepID
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96802|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "CAN"
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .ActionPerformedBy = strActionPerformedBy
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(strResourceID, oLogItem)

    End Sub


    ''' <summary>
    ''' System-attributed entry for a step becoming active, with State "ACT". Besides
    ''' GetLogDetailInfo, it loads the ProcessStepInstanceView for the step to take its Participant,
    ''' which appears in the trace and as Assignee. AssignedOn and StartTime are the step's start
    ''' time, and EndTime is Date.MinValue.
    ''' </summary>
    Private Sub CreateSetActiveLog(oToken As SecurityToken, processStepID As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oProcessStepInstanceView As ProcessStepInstance.ProcessStepInstanceView
        Dim oLogEntry As New Albezo.Workflow.Log.Entry
        Dim oProcStepInstance As ProcessStepInstance

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oProcStepInstance = New ProcessStepInstance(sConnString, sProviderString)
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
            oProcStepInstance.sConnString = sConnString
            oProcStepInstance.sProviderString = sProviderString
        Else
            oProcStepInstance = New ProcessStepInstance
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        ' The view is read before the log details and must exist for the Participant reads below.
        oProcessStepInstanceView = oProcStepInstance.GetProcessStepInstanceByInstID(processStepID)
        oEntryInfo = oLogEntry.GetLogDetailInfo(processStepID)

        Dim sTrace As New System.Text.StringBuilder
        ' Only this builder starts its trace with the step's start time, under tag 63036, instead
        ' of the update time.
        sTrace.Append(String.Format("{0}|2||{1}|1||", "63036", oEntryInfo.strStepStartTime.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90079", oProcessStepInstanceView.Participant))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))


        With oLogItem
            .CreatedBy = "{00000000-0000-0000-0000-000000000000}"
            .StepId = processStepID
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96803|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "ACT"
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = Date.MinValue
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .AssignedOn = oEntryInfo.StepStartTime
            .Assignee = oProcessStepInstanceView.Participant
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub


    ''' <summary>
    ''' Skip entry attributed to the token's resource, with State "SKP"; StartTime and EndTime are
    ''' the step's start and update times.
    ''' </summary>
    Private Sub CreateSetSkipLog(oToken As SecurityToken, processStepID As String)

        Dim oLogItem As New Albezo.Workflow.Log.LogItem
        Dim oLogEntry As New Albezo.Workflow.Log.Entry

        If sConnString <> "" Then
            ' Sets the connection string only if one is present. If the connection string is Nothing, the Log class looks for the
            ' connection string in the web.config file; if the connection string is other than Nothing, it is treated as a valid 
            ' database connection string and used.
            oLogEntry.sConnString = sConnString
            oLogEntry.sProviderString = sProviderString
        End If

        Dim oEntryInfo As New Albezo.Workflow.Log.Entry.EntryInfo
        oEntryInfo = oLogEntry.GetLogDetailInfo(processStepID)

        Dim sTrace As New System.Text.StringBuilder
        sTrace.Append(String.Format("{0}|2||{1}|1||", "90238", oEntryInfo.strStepUpdatedOn.ToString()))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96781", oEntryInfo.Field))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96782", oEntryInfo.StateDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96783", oEntryInfo.ProcessDefinitionName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96784", oEntryInfo.StepName))
        sTrace.Append(String.Format("{0}|2||{1}|1||", "96785", oEntryInfo.StepStateDescription))


        With oLogItem
            .CreatedBy = oToken.ResourceId
            .StepId = processStepID
            .WFProcessId = oEntryInfo.ProcessInstanceID
            .Description = "|3||96804|3||"
            .Type = 0
            .Trace = sTrace.ToString
            .Entity = oEntryInfo.Entity
            .EntityID = oEntryInfo.EntityID
            .Field = oEntryInfo.Field
            .State = "SKP"
            .StartTime = oEntryInfo.StepStartTime
            .EndTime = oEntryInfo.StepUpdatedOn
            .StepType = oEntryInfo.StepType
            .CreatedOn = CreatedOn
            .ActionPerformedOn = oEntryInfo.StepUpdatedOn
            .StateDefinitionId = oEntryInfo.StateDefinitionID
            .StateDefName = oEntryInfo.StateDefinitionName
            .ProcessName = oEntryInfo.ProcessDefinitionName
            .StepName = oEntryInfo.StepName
            .CurrentStepStatus = oEntryInfo.StepStateDescription
            .AssignedTo = oEntryInfo.AssignedTo
        End With

        oLogEntry.Add(oToken.ResourceId, oLogItem)

    End Sub

    ''' <summary>
    ''' Resolves an id to a display name by checking Resources and contact in one UNION query, using
    ''' the instance's connection settings. The first row read wins; when no row is found the result
    ''' is an empty string. Any failure is rethrown as a new Exception.
    ''' </summary>
    Private Function getResourceName(strResourceID As String) As String
        Dim dr As IDataReader = Nothing
        Dim sbData As New StringBuilder
        Dim oDB As DBAccess = Nothing
        Dim paramList As New ArrayList

        Try

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            With sbData
                ' UNION removes duplicate names. If the id matches rows with different names, two
                ' rows come back in no guaranteed order. NOLOCK reads do not wait on writers'
                ' locks.
                .Append(" Select Name FROM Resources  WITH (NOLOCK) where ResourceId=? ")
                .Append(" UNION ")
                .Append(" select name from contact  WITH (NOLOCK) where contactid =? ")
            End With

            ' The same id is added twice because each ? placeholder takes its own parameter, in
            ' order.
            paramList.Add(New CPDBParameter("@ResCreatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
            paramList.Add(New CPDBParameter("@ConCreatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
            ' CloseConnection makes closing the reader close its connection as well, and the
            ' Finally block relies on that.
            dr = oDB.ExecuteReader(sbData.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            paramList.Clear()

            If (dr.Read()) Then
                getResourceName = dr.GetValue(0).ToString()
            Else
                getResourceName = ""
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Closes and disposes the reader before releasing oDB, in that order, on success and
            ' on failure alike.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
                dr.Dispose()
                dr = Nothing
            End If
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If

        End Try

    End Function


    ''' <summary>
    ''' Returns the SQL text that lists codes and names for an entity field: a statement stored for
    ''' that pair in cpmetadataextension, or otherwise a default CodeDetail query. getEntityState
    ''' executes whatever is returned, so the statement must put the code in the first column and a
    ''' string name in the second.
    ''' </summary>
    Private Function getLookupStatement(Entity As String, Field As String) As String
        Dim strlooup As String = String.Empty
        Dim strlookupsql As String = String.Empty
        Dim dr As IDataReader = Nothing
        Dim oDB As DBAccess = Nothing
        Dim paramList As New ArrayList

        Try

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            strlooup = " select lookupstatement from cpmetadataextension where entity=? and Field =? "
            paramList.Add(New CPDBParameter("@Entity", DbType.String, Entity))
            paramList.Add(New CPDBParameter("@Field", DbType.String, Field))

            dr = oDB.ExecuteReader(strlooup, paramList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            paramList.Clear()

            If (dr.Read()) Then
                ' Only the first metadata row is used, and GetString requires the stored statement
                ' to be a non-null string.
                strlookupsql = dr.GetString(0)
            Else
                strlookupsql = "select CodeDetail, Description as Name from CodeDetail  WITH (NOLOCK) where Deleted=0 and "
                ' CodeType is the entity and field joined with no separator, with single quotes
                ' doubled inside the literal. For example, Request and Status give
                ' CodeType='RequestStatus', and O'Deal with Type gives 'O''DealType'.
                strlookupsql = strlookupsql & "CodeType='" & (Entity & Field).Replace("'", "''") & "' order by Name"
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
                dr.Dispose()
                dr = Nothing
            End If
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If

        End Try

        Return strlookupsql
    End Function

    ''' <summary>
    ''' Finds the display name for a code. It runs the statement from getLookupStatement with no
    ''' parameters and scans the rows in order, comparing the first column to sCode without regard
    ''' to case. The first match's second column is returned; with no match the result is an empty
    ''' string. For example, the code "open" matches a row whose first column is "OPEN".
    ''' </summary>
    Private Function getEntityState(sEntity As String, sField As String, sCode As String) As String
        Dim strLookup As String = String.Empty
        Dim dr As IDataReader = Nothing
        Dim sValue As String = String.Empty
        Dim oDB As DBAccess = Nothing
        Dim paramList As New ArrayList

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            ' getLookupStatement opens and releases its own DBAccess, so this method makes two
            ' queries through two data-access objects.
            strLookup = getLookupStatement(sEntity, sField)
            dr = oDB.ExecuteReader(strLookup, paramList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            paramList.Clear()

            While (dr.Read())
                ' ToUpper uses the current culture. A Nothing sCode throws here on the first row,
                ' but an empty result set never reaches this comparison.
                If dr.GetValue(0).ToString().ToUpper() = sCode.ToUpper() Then
                    ' GetString needs the name column to hold a non-null string value.
                    sValue = dr.GetString(1)
                    Exit While
                End If
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
                dr.Dispose()
                dr = Nothing
            End If
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If

        End Try

        Return sValue
    End Function

    ''' <summary>
    ''' Returns the database server's current time through a scalar query, using the same connection
    ''' choice as the other helpers. If the scalar result is Nothing, the function's return variable
    ''' is never assigned, and the default Date value, 1/1/0001, is returned.
    ''' </summary>
    Private Function GetDate() As DateTime
        Dim oDB As DBAccess = Nothing
        Dim sSQL As String = String.Empty
        Dim result As Object = Nothing

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            sSQL = "SELECT GetDate()"
            ' Passes Nothing for the parameters and 0 as the timeout, rather than iCommandTimeOut.
            result = oDB.ExecuteScalar(sSQL, Nothing, CommandType.Text, 0)

            If Not result Is Nothing Then
                GetDate = CDate(result)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
            End If
        End Try
    End Function

End Class
End Namespace
