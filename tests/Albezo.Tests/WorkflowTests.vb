Imports System.Configuration
Imports System.IO
Imports System.Web
Imports Albezo.Workflow
Imports Xunit

''' <summary>The workflow engine: definitions, process instances and steps, logs, reminders, delegation, reset.</summary>
Public Class WorkflowTests

    Private Shared ReadOnly StepId As String = "{30000003-0000-0000-0000-0000000000b1}"
    Private Shared ReadOnly ProcessId As String = "{30000003-0000-0000-0000-0000000000b2}"

    ''' <summary>
    ''' A page request as the workflow pages make one (English browser). On Mono, starting System.Web's
    ''' runtime swaps the configuration system for the web one, which outside a host has no
    ''' appSettings: the client one, reading the tests' App.config, is put back.
    ''' </summary>
    Private Shared Sub PageRequest()
        StartWebRuntime()
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("/", Path.GetTempPath(), "Workflow.aspx", "", New StringWriter()))
    End Sub

    <Fact>
    Public Sub WorkflowApiReadsTheEntitysWorkflowSettings()
        Dim api As New COMAPI.WorkflowAPI("SqlClient", ConfigurationManager.AppSettings("SQLSettings"), "30")
        Assert.True(ReachesServer(Sub() api.IsWorkflowEnabled("Request", ResourceId)))
        Assert.True(ReachesServer(Sub() api.GetAvailableStates(2, "Request", StepId, ResourceId, Nothing)))
    End Sub

    <Fact>
    Public Sub StateDefinitionFiltersAreOrderedByLevel()
        ' Filter entries are "|"-separated, ordered by their fifth part.
        Dim definition As New State.StateDefinition
        Assert.Equal("Request|Type|T2|Travel|1||Request|Office|O7|Oslo|2||Request|Team|T9|Ops|3",
                     definition.SortFilterCriteriaList("Request|Team|T9|Ops|3||Request|Type|T2|Travel|1||Request|Office|O7|Oslo|2"))
    End Sub

    <Fact>
    Public Sub StateDiagramLayoutNeedsTheWorkflowAdministrationFeature()
        Dim layout As New Xml.XmlDocument
        layout.LoadXml("<layout><shapes><shape id=""" & StepId & """ posX=""10"" posY=""20"" /></shapes><connections /></layout>")
        Dim definition As New State.StateDefinition

        Assert.Throws(Of ArgumentException)(Sub() definition.SaveLayoutShapes(Nothing, layout))
        GrantFeatures("B073")
        Assert.Contains("does not have required feature", Assert.ThrowsAny(Of Exception)(Sub() definition.SaveLayoutShapes(Token(), layout)).Message, StringComparison.OrdinalIgnoreCase)
        GrantFeatures("WFA")
        Assert.True(ReachesServer(Sub() definition.SaveLayoutShapes(Token(), layout)))
    End Sub

    <Fact>
    Public Sub ImportedDefinitionsAreReadAndTheirSchemaCompared()
        MultilingualSite()
        PageRequest()
        Dim validate As State.Validate
        Try
            validate = New State.Validate
        Finally
            HttpContext.Current = Nothing
        End Try
        Dim imported As DataSet = validate.ConvertXML2DataSet("<NewDataSet><WorkflowStateDefinition><Id>1</Id><Name>Approval</Name></WorkflowStateDefinition>" &
                                                               "<WorkflowStateStep><Id>2</Id><Code>NEW</Code><Name>New</Name></WorkflowStateStep></NewDataSet>")
        Assert.Equal({"WorkflowStateDefinition", "WorkflowStateStep"}, imported.Tables.Cast(Of DataTable)().Select(Function(t) t.TableName))

        Dim target As New DataSet
        target.Tables.Add("WorkflowStateDefinition").Columns.AddRange({New DataColumn("Id"), New DataColumn("Name")})
        target.Tables.Add("WorkflowStateStep").Columns.AddRange({New DataColumn("Id"), New DataColumn("Code"), New DataColumn("Name")})
        Assert.True(validate.ValidateDataSetSchema(imported, target, New ArrayList))

        ' A table with other columns, or one the target lacks, fails unless it is left out.
        target.Tables("WorkflowStateStep").Columns.Remove("Name")
        Assert.False(validate.ValidateDataSetSchema(imported, target, New ArrayList))
        Assert.True(validate.ValidateDataSetSchema(imported, target, New ArrayList From {"WorkflowStateStep"}))

        ' A document type declaration is refused.
        Assert.ThrowsAny(Of Exception)(Function() validate.ConvertXML2DataSet("<!DOCTYPE x [<!ENTITY e ""v"">]><x>&e;</x>"))
    End Sub

    <Fact>
    Public Sub ProcessDefinitionsAndStepConfigurationAreRead()
        Dim definition As New Process.ProcessDefinition
        definition.structProcessDefinition.DefinitionId = ProcessId
        Assert.True(ReachesServer(Sub() definition.LoadDefinition()))
        Assert.True(ReachesServer(Sub() Call New Process.StepConfiguration().GetSplitDecision(StepId)))
    End Sub

    <Fact>
    Public Sub ProcessInstancesAreCreatedAndCancelledInTheDatabase()
        Dim process As New Instances.Process
        ' The changed record: entity, id, state definition, field, new state, original state, from state.
        Dim changed As New DataSet
        Dim row As DataTable = changed.Tables.Add()
        For Each column As String In {"Entity", "EntityId", "StateDefinitionId", "Field", "State", "OrgState", "FromStateId", "ResourceId"}
            row.Columns.Add(column)
        Next
        row.Rows.Add("Request", StepId, ProcessId, "Status", "APP", "NEW", StepId, ResourceId)
        Assert.True(ReachesServer(Sub() process.CreateWorkFlow(Token(), changed, "0")))
        Assert.True(ReachesServer(Sub() process.Cancel(Token(), ProcessId)))
    End Sub

    <Fact>
    Public Sub StepsAreRunThroughTheirShape()
        ' A step is run only with a token; its shape is found from the step's type.
        Dim processStep As New Instance.ProcessStep(StepId)
        Assert.Throws(Of ArgumentException)(Sub() processStep.Process(Nothing, Nothing))
        Assert.True(ReachesServer(Sub() processStep.CancelSteps(Token(), ProcessId)))
        Assert.True(ReachesServer(Sub() Call New Shapes.Provider(Token(), StepId).ToString()))
    End Sub

    <Fact>
    Public Sub LogRemindersDelegationAndResetReadAndWriteTheDatabase()
        Assert.Throws(Of ArgumentException)(Function() New Log.Entry().Add(Token(), Nothing))
        ' The kind read from an item can be set back.
        Dim item As New Log.LogItem With {.Type = "1"}
        item.Type = item.Type
        Assert.Equal("S", item.Type)
        Assert.True(ReachesServer(Sub() Call New Log.Entry().Add(Token(), New Log.LogItem With {.EntityID = StepId, .Entity = "Request", .WFProcessId = ProcessId, .StepId = StepId, .Description = "Approved"})))

        Assert.True(ReachesServer(Sub() Call New Report.Reminder().GetWorkflowReminder(Token(), "Request", ResourceId)))

        ' Changed and new delegations are written; one that cannot be written is reported.
        Dim delegation As String = "<NewDataSet><table1 deleted=""0""><EntityId>R</EntityId><Entity>Request</Entity><ParticipantType>res</ParticipantType>" &
                                   "<ParticipantId>" & StepId & "</ParticipantId><ParticipantCode>x</ParticipantCode><EntityType>REQ</EntityType><Enabled>true</Enabled></table1></NewDataSet>"
        MultilingualSite()
        PageRequest()
        Try
            Dim preference As New Report.Preference
            Assert.Throws(Of ArgumentException)(Sub() preference.SaveDelegation(Token(), ResourceId, Nothing))
            Assert.True(ReachesServer(Sub() preference.SaveDelegation(Token(), ResourceId, delegation)))
            Assert.True(ReachesServer(Sub() preference.SaveDelegation(Token(), ResourceId, delegation.Replace("<EntityId>R</EntityId>", "<EntityId></EntityId>"))))
        Finally
            HttpContext.Current = Nothing
        End Try

        GrantFeatures("WFA")
        Assert.True(ReachesServer(Sub() Call New Report.ResetWorkflow("E", "0").GetEntity(Token())))
    End Sub

End Class
