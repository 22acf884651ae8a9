' Gathers every stored row that belongs to one workflow state definition into a single DataSet,
' and offers helpers that retarget those rows to a new definition id. FillDataSet runs one query
' per table, keyed on structStateDefinition.StateDefinitionId. Each query reaches its rows through
' nested subqueries: definition, state steps, transitions, process definitions, process steps, and
' then step details and attachments. The copy helpers read tables from that DataSet by the names
' FillDataSet gives them, so the two must agree. Both copy helpers dispose the DataSet they
' receive. The remaining helpers build comma lists and SQL fragments from XML and string lists.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Xml
Imports System.Xml.XPath
Imports System.Linq

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations
Imports System.Text
Imports Csla
Imports Csla.Server
Imports Albezo.BusinessEvents.Business
Imports Albezo.CommonServices.AttachmentUtility
Imports Albezo.CommonServices.Extensions

Namespace Workflow.State
Partial Public Class StateDefinition
    Inherits Albezo.Core.BusinessBase

#Region " Private Methods "

    ''' <summary>
    ''' Returns a DataSet with one table per source table, each named after it and in
    ''' parent-to-child order, so Tables(0) is the definition itself. Every query selects the source
    ''' columns plus a constant ProcessStatusFlag of 0. Rows whose Deleted flag is set are left out
    ''' at the levels each query checks. A table with no matching rows is still added, empty, with
    ''' its columns.
    ''' </summary>
    Private Function FillDataSet() As Data.DataSet
        Dim oTable As New Data.DataTable
        Dim cSql As New System.Text.StringBuilder()
        Dim oDBAccess As New DBAccess
        Dim oParameters As ArrayList = Nothing
        Dim oSelectDS As New Data.DataSet
        Dim oRetDS As New Data.DataSet
        Dim str As New System.Text.StringBuilder()

        ' Every block below follows the same pattern: fresh parameter list and DataSet, cleared
        ' SQL text, one query, then a renamed copy of the first result table appended to oRetDS.
        Try
            oParameters = New ArrayList
            ' The ? is a positional placeholder bound to the single parameter added next, so each
            ' query needs exactly as many parameters as placeholders, in order.
            cSql.Append("SELECT *, 0 as ProcessStatusFlag FROM WorkflowStateDefinition WHERE WorkflowStateDefinitionId=? and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            ' A DataTable can belong to only one DataSet, so the result is copied before being
            ' added to oRetDS.
            oTable = oSelectDS.Tables(0).Copy()
            ' The copy helpers look tables up by this name, so renaming a table here means
            ' changing every lookup as well.
            oTable.TableName = "WorkflowStateDefinition"
            oRetDS.Tables.Add(oTable)

            ' A new list is needed because a leftover parameter from the previous query would be
            ' bound to this query's placeholder list.
            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            ' Replacing the builder's whole current text with an empty string clears it before the
            ' next statement is appended.
            cSql.Replace(cSql.ToString, String.Empty)
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowStateEntityFilter WHERE WorkflowStateDefinitionId=? and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowStateEntityFilter"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowStateStep WHERE WorkflowStateDefinitionId=? and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowStateStep"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Access rows are tied to state steps, not to the definition, so they are selected
            ' through the ids of this definition's non-deleted steps.
            cSql.Append("Select *,0 as ProcessStatusFlag FROM WorkflowStateEntityAccess WHERE StateStepId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("WorkflowStateDefinitionId=? and Deleted=0)  and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowStateEntityAccess"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Only transitions whose FromStateId is one of this definition's steps are selected,
            ' so a transition is found through the step it leaves from.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowStateTransition Where FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("WorkflowStateDefinitionId=? and Deleted=0) and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowStateTransition"
            oRetDS.Tables.Add(oTable)


            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Transition access rows sit two levels down: access, then transition, then step, then
            ' definition.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowStateTransitionAccess Where TransitionId in (SELECT TransitionId FROM WorkflowStateTransition ")
            cSql.Append("Where FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("WorkflowStateDefinitionId=? and Deleted=0) and Deleted=0)  and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowStateTransitionAccess"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Process definitions are reached here through the transitions they hang on, not
            ' through a definition id column.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessDefinition WHERE TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("WorkflowStateDefinitionId=? and Deleted=0) and Deleted=0) and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessDefinition"
            oRetDS.Tables.Add(oTable)


            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Process steps extend the same chain one level further, through WFProcessId.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessStep WHERE WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("WorkflowStateDefinitionId=? and Deleted=0) and Deleted=0) and Deleted=0)  and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessStep"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Step transitions are matched by FromStepId, so a step transition is found through
            ' the process step it starts from.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessStepTransition NOLOCK WHERE FromStepId in ")
            cSql.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE Deleted=0 and WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where Deleted=0 and FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("Deleted=0 and WorkflowStateDefinitionId=? )))) and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessStepTransition"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' The UNION combines two sets of layout rows. The first set is state step shapes
            ' recorded against this definition. The second set is layouts of every process
            ' definition whose WorkflowStateDefinitionId matches. Duplicates between them are
            ' removed.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowShapeLayout WHERE DefinitionId=? and Deleted=0 ")
            cSql.Append("AND ShapeId IN (SELECT StateStepId FROM WorkflowStateStep WHERE WorkflowStateDefinitionId=? AND Deleted=0) UNION ")
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowShapeLayout WHERE Deleted=0 and DefinitionId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE Deleted=0 and WorkflowStateDefinitionId=?)")
            ' The statement has three placeholders, so the same id is bound three times, in the
            ' order the placeholders appear.
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId3", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowShapeLayout"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Escalations are found through the process step they belong to, down the same step,
            ' process, transition and state step chain.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessEscalation WHERE Deleted=0 and ProcessStepId in")
            cSql.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE Deleted=0 and WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("Deleted=0 and WorkflowStateDefinitionId=?)))) and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessEscalation"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Same chain as escalations, applied to notification rows.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessNotification WHERE Deleted=0 and ProcessStepId in ")
            cSql.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE  WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where Deleted=0 and FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("Deleted=0 and WorkflowStateDefinitionId=?)))) and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessNotification"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Action steps use the same chain, with a Deleted=0 check at each nesting level.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessActionStep WHERE Deleted=0 and ProcessStepId in ")
            cSql.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("WorkflowStateDefinitionId=? and Deleted=0) and Deleted=0) and Deleted=0) and Deleted=0) and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessActionStep"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Join decisions are joined to their process step so that both the decision and its
            ' step must be non-deleted. Only the decision's own columns (jd.*) are returned.
            cSql.Append("SELECT jd.*, 0 as ProcessStatusFlag FROM WorkflowProcessJoinDecision jd, WorkflowProcessStep ps WHERE ")
            cSql.Append("jd.ProcessStepId=ps.ProcessStepId AND ps.WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where Deleted=0 and FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("Deleted=0 and WorkflowStateDefinitionId=?))) AND jd.Deleted=0 AND ps.Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessJoinDecision"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' Split decisions are handled exactly like join decisions, joined to their process
            ' step and checked on both sides for deletion.
            cSql.Append("SELECT sd.*, 0 as ProcessStatusFlag FROM WorkflowProcessSplitDecision sd, WorkflowProcessStep ps WHERE ")
            cSql.Append("sd.ProcessStepId=ps.ProcessStepId AND ps.WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and TransitionId in ")
            cSql.Append("(SELECT TransitionId FROM WorkflowStateTransition Where Deleted=0 and FromStateId in (SELECT StateStepId FROM WorkflowStateStep WHERE ")
            cSql.Append("Deleted=0 and WorkflowStateDefinitionId=?))) AND sd.Deleted=0 AND ps.Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessSplitDecision"
            oRetDS.Tables.Add(oTable)


            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable
            cSql.Replace(cSql.ToString, String.Empty)
            ' From here on, process definitions are reached directly through their
            ' WorkflowStateDefinitionId column rather than through transitions.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessStepSurvey WHERE Deleted=0 and ProcessStepId in ")
            cSql.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE Deleted=0 and WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and WorkflowStateDefinitionId=?))")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessStepSurvey"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable

            cSql.Replace(cSql.ToString, String.Empty)
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessStepPrjConfig WHERE Deleted=0 and ProcessStepId in ")
            cSql.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE Deleted=0 and WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and WorkflowStateDefinitionId=?))")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessStepPrjConfig"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable

            cSql.Replace(cSql.ToString, String.Empty)
            ' Phases hang off project configs, so they are found through config, then step, then
            ' process definition.
            cSql.Append("SELECT *,0 as ProcessStatusFlag FROM WorkflowProcessStepPrjPhase WHERE Deleted=0 and ProcessStepPrjConfigId in ")
            cSql.Append("(SELECT ProcessStepPrjConfigId FROM WorkflowProcessStepPrjConfig WHERE Deleted=0 and ProcessStepId in ")
            cSql.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE Deleted=0 and WFProcessId in ")
            cSql.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE Deleted=0 and WorkflowStateDefinitionId=?))) ")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowProcessStepPrjPhase"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable

            cSql.Replace(cSql.ToString, String.Empty)
            ' Attachments whose referenceid is a non-deleted process step of any non-deleted
            ' process definition carrying this state definition id.
            cSql.Append("SELECT *, 0 as ProcessStatusFlag FROM KMAttachment where deleted=0 and  referenceid in ")
            cSql.Append("( select processstepid from workflowprocessstep a join workflowprocessdefinition b ")
            cSql.Append(" on a.wfprocessid = b.workflowprocessdefinitionid and a.deleted=0 and b.deleted=0 where ")
            cSql.Append(" b.workflowstatedefinitionid=? ) ")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "KMAttachment"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable

            cSql.Replace(cSql.ToString, String.Empty)
            ' Visibility rows for the same attachment set selected just above, matched by
            ' attachmentid.
            cSql.Append("SELECT *, 0 as ProcessStatusFlag from KMAvailableTo where attachmentid in( ")
            cSql.Append("SELECT attachmentid FROM KMAttachment where deleted=0 and  referenceid in ")
            cSql.Append("( select processstepid from workflowprocessstep a join workflowprocessdefinition b ")
            cSql.Append(" on a.wfprocessid = b.workflowprocessdefinitionid and a.deleted=0 and b.deleted=0 where ")
            cSql.Append(" b.workflowstatedefinitionid=? )) ")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "KMAvailableTo"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable

            cSql.Replace(cSql.ToString, String.Empty)
            ' Edit permission rows for that same attachment set, matched by attachmentid.
            cSql.Append("SELECT *, 0 as ProcessStatusFlag from KMAllowEditTo where attachmentid in( ")
            cSql.Append("SELECT attachmentid FROM KMAttachment where deleted=0 and  referenceid in ")
            cSql.Append("( select processstepid from workflowprocessstep a join workflowprocessdefinition b ")
            cSql.Append(" on a.wfprocessid = b.workflowprocessdefinitionid and a.deleted=0 and b.deleted=0 where ")
            cSql.Append(" b.workflowstatedefinitionid=? )) ")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "KMAllowEditTo"
            oRetDS.Tables.Add(oTable)

            oParameters = New ArrayList
            oSelectDS = New Data.DataSet
            oTable = New Data.DataTable

            cSql.Replace(cSql.ToString, String.Empty)
            ' Auto-transition settings are keyed by state step, so they are found through this
            ' definition's steps.
            cSql.Append("SELECT *, 0 as ProcessStatusFlag  FROM WorkflowAutoTransitionConfig  WITH (NOLOCK) WHERE StateStepId IN (SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) ")
            cSql.Append("WHERE WorkflowStateDefinitionId=? and Deleted=0) and Deleted=0")
            oParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
            oSelectDS = oDBAccess.ExecuteDataSet(cSql.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            oTable = oSelectDS.Tables(0).Copy()
            oTable.TableName = "WorkflowAutoTransitionConfig"
            oRetDS.Tables.Add(oTable)


            ' A copy is returned because the Finally block below disposes oRetDS after this line
            ' runs.
            Return oRetDS.Copy
        Catch ex As Exception

            ' Failures surface as a plain Exception carrying the original message and the
            ' original's InnerException.
            Throw New Exception(ex.Message, ex.InnerException)

        Finally
            ' Runs on success and failure alike, releasing the last query DataSet and the
            ' accumulated result.
            If Not oSelectDS Is Nothing Then
                oSelectDS.Dispose()
            End If

            If Not oRetDS Is Nothing Then
                oRetDS.Dispose()
            End If

            If Not oSelectDS Is Nothing Then
                oSelectDS.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns a one-table copy of the definition row, prepared for insertion under
    ''' sNewDefinitionId. The new row is marked inactive and stamped as created and updated by
    ''' structStateDefinition.ResourceId at the current local time. All other columns keep the
    ''' source values, including ProcessStatusFlag 0.
    ''' </summary>
    Private Function CopyStateDefinition(ByVal oDataSet As Data.DataSet, _
                                           ByVal sNewDefinitionId As String) As Data.DataTable

        Dim sTempTable As String = String.Empty
        Dim oTable As New Data.DataTable
        Dim oRow As Data.DataRow
        Dim cmd As IDbCommand = Nothing

        Try

            ' Working on a copy leaves the source table unchanged. It also keeps the returned
            ' table usable after oDataSet is disposed in the Finally block.
            oTable = oDataSet.Tables("WorkflowStateDefinition").Copy()
            ' When FillDataSet found no definition, the table is empty, Rows(0) throws, and the
            ' Catch rewraps the error.
            oRow = oTable.Rows(0)
            If Not oRow Is Nothing Then
                oRow("WorkflowStateDefinitionId") = Utility.GetGUID(sNewDefinitionId)
                ' The copy starts inactive regardless of the source definition's Active value.
                oRow("Active") = False
                oRow("CreatedBy") = Utility.GetGUID(structStateDefinition.ResourceId)
                oRow("CreatedOn") = DateTime.Now
                oRow("UpdatedBy") = Utility.GetGUID(structStateDefinition.ResourceId)
                oRow("UpdatedOn") = DateTime.Now
            End If


            Return oTable

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)

        Finally
            ' The DataSet passed in is disposed here, so callers should take every table they need
            ' from it before or without relying on it afterwards.
            If Not oDataSet Is Nothing Then
                oDataSet.Dispose()
            End If

            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If

        End Try


    End Function

    ''' <summary>
    ''' Unlike CopyStateDefinition, this writes the new definition id into the rows of the caller's
    ''' own WorkflowStateEntityFilter table, and only then returns a copy. The source table is
    ''' therefore changed. Only the definition id column changes; each row's other columns keep
    ''' their values. An empty table yields an empty copy.
    ''' </summary>
    Private Function CopyWorkflowEntityFilter(ByVal oDataSet As Data.DataSet, _
                                        ByVal sNewDefinitionId As String) As Data.DataTable

        Dim sTempTable As String = String.Empty
        Dim cmd As IDbCommand = Nothing

        Try
            For Each oRow As Data.DataRow In oDataSet.Tables("WorkflowStateEntityFilter").Rows
                oRow("WorkflowStateDefinitionId") = Utility.GetGUID(sNewDefinitionId)
            Next

            ' The copy is taken after the rewrite, so it carries the new id and outlives the
            ' disposal in the Finally block.
            Return oDataSet.Tables("WorkflowStateEntityFilter").Copy()

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)

        Finally
            If Not oDataSet Is Nothing Then
                oDataSet.Dispose()
            End If

            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If

        End Try


    End Function


    ''' <summary>
    ''' Joins the id attributes of the children of the root's shapes element into a comma list in
    ''' document order. For example, children with ids a, b and c give "a,b,c", and no children give
    ''' an empty string.
    ''' </summary>
    Private Function GetShapesId(ByVal oXMLDoc As XmlDocument) As String

        Dim xmlNode As XmlNode = Nothing
        Dim sBuf As New System.Text.StringBuilder

        Try

            ' If the root has no shapes child, Item returns Nothing and reading FirstChild throws,
            ' which the Catch rewraps.
            xmlNode = oXMLDoc.DocumentElement.Item("shapes").FirstChild

            If Not xmlNode Is Nothing Then

                ' Every child must carry an id attribute, otherwise Attributes("id") is Nothing
                ' and reading Value throws.
                sBuf.Append(xmlNode.Attributes("id").Value)

                ' The first id is written without a separator so the list never starts with a
                ' comma; later ids are each prefixed by one.
                xmlNode = xmlNode.NextSibling

                While Not xmlNode Is Nothing
                    sBuf.Append("," + xmlNode.Attributes("id").Value)
                    xmlNode = xmlNode.NextSibling
                End While

            End If

            Return sBuf.ToString()

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)

        End Try


    End Function


    ''' <summary>
    ''' Chooses the keyword for adding another condition to SQL text. For example, "select * from t"
    ''' gives " where ", and "select * from t where a=1" gives " and ". The test is a
    ''' case-insensitive substring search, so "where" anywhere in the text counts, including inside
    ''' a subquery or an identifier.
    ''' </summary>
    Private Function AppendWhereOrAnd(ByVal strSql As String) As String
        AppendWhereOrAnd = IIf(strSql.ToLower.IndexOf("where") = -1, " where ", " and ")

    End Function


    ''' <summary>
    ''' Returns the first entry of aSource that begins with the trimmed search text, or an empty
    ''' string when none does or the list is empty. For example, entries "AB1" and "XAB" searched
    ''' with "AB " give "AB1". The match is case-sensitive. Every entry must be a String for the
    ''' CType to succeed.
    ''' </summary>
    Private Function FindOccurrance(ByVal aSource As ArrayList, _
                               ByVal sSearchString As String) As String

        Dim iCount As Integer = 0
        Dim sFound As String = String.Empty


        For iCount = 0 To aSource.Count - 1
            ' IndexOf = 0 means the search text starts at the first character, which makes this a
            ' prefix test. An empty search text matches position 0, so the first entry would be
            ' returned.
            If CType(aSource(iCount), String).IndexOf(sSearchString.Trim) = 0 Then
                sFound = CStr(aSource(iCount))
                Exit For
            End If
        Next


        Return sFound

    End Function

#End Region

End Class
End Namespace
