' Checks whether the process definitions of one workflow state definition point at projects and
' user-defined fields (UDFs) that still exist and are usable. The Boolean functions run a query
' and report only pass or fail. The underscore Subs run matching queries and write one entry per
' offending row into the class's oErrorDetailsDs through AddToDataSet. Every method opens its own
' DBAccess and releases it in Finally. All of them share the fixed @ProjectId value, the step and
' process-definition joins, and the class's message lookups (GetDStrings, hColStrings).
Imports System.Text
Imports Albezo.CommonServices.DataAccess
Imports System.Data.SqlClient
Imports Albezo.CommonServices.Exceptions
Imports System.Configuration
Imports Albezo.CommonServices
Namespace Workflow.State
Partial Public Class Validate


    ''' <summary>
    '''  Validate the Source Project Configuration of the incorporated WorkflowStateDefinitionId
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId">Source WorkflowStateDefinitionId</param>
    ''' <returns>Boolean Value</returns>
    Private Function ValidateSourceProjectConfiguration(ByVal sWorkflowStateDefinitionId As String) As Boolean
        ' Counts the distinct projects referenced by the state definition's process-step project
        ' configurations and compares that with how many of them exist as non-deleted Project
        ' rows. Any difference means at least one referenced project is missing or deleted.
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        Try
            sSql.Append("DECLARE @Source_Count AS INT ")
            sSql.Append("DECLARE @Target_Count AS INT ")
            sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
            sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
            ' @ProjectId holds a fixed GUID. Both counts exclude configuration rows carrying that
            ' value, so only rows tied to a specific project take part in the comparison.
            sSql.Append("SET @ProjectId='00000000-0000-0000-0000-000000000000' ")
            sSql.Append("SET @WorkflowStateDefinitionId=? ")
            ' Source_Count counts distinct ProjectIds from non-deleted configurations under
            ' non-deleted steps of non-deleted process definitions of this state definition.
            ' Because of the DISTINCT, a project used by five steps counts once.
            sSql.Append("SELECT @Source_Count=count(1) FROM ")
            sSql.Append("(SELECT Distinct wpsc.ProjectId FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId and wpsc.Deleted=0x0 ")
            sSql.Append("AND wpsc.ProjectId!=@ProjectId ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId and wpd.Deleted=0x0) dtSource ")
            ' Target_Count applies the same subquery but counts only ProjectIds that still have a
            ' Project row with Deleted=0. For example, three distinct referenced projects, one of
            ' them deleted, give Source_Count=3 and Target_Count=2.
            sSql.Append("SELECT @Target_Count=Count(1) FROM Project WHERE Deleted=0 and ProjectId IN(SELECT Distinct wpsc.ProjectId FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId and wpsc.Deleted=0x0 ")
            sSql.Append("AND wpsc.ProjectId!=@ProjectId ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId and wpd.Deleted=0x0) ")
            ' With the counts from the example above (3 against 2), the batch returns 0x0. When
            ' every referenced project is alive it returns 0x1. When nothing is referenced, both
            ' counts are 0 and it also returns 0x1.
            sSql.Append("IF @Target_Count!=@Source_Count ")
            sSql.Append("SELECT 0x0 ")
            sSql.Append("Else ")
            sSql.Append("SELECT 0x1 ")

            ' One Guid parameter, built from the string id by Utility.GetGUID, fills the single ?
            ' placeholder in the batch.
            alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId1", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))

            ' The batch's last SELECT is a binary literal, which ADO.NET surfaces as a byte array.
            ' The result is therefore handled through IsArray and late binding rather than as a
            ' Boolean directly.
            Dim retValue As Object = DBAccess.ExecuteScalar(sSql.ToString(), alParaList, CommandType.Text, 0)
            If (Not retValue Is Nothing) Then
                If (IsArray(retValue)) Then
                    ' Takes the first byte of the binary result and lets late binding turn it into
                    ' the Boolean return value: 0 becomes False, 1 becomes True.
                    Return retValue(0)
                Else
                    Return retValue
                End If
            Else
                ' A missing scalar is reported as a failed check.
                Return False
            End If

        Catch ex As Exception
            ' Rewraps the message and inner exception in a plain Exception, so callers see the
            ' generic Exception type rather than the original one.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Runs on success and on failure, so the DBAccess resources are released even when a
            ' query throws.
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try

    End Function


    ''' <summary>
    '''  Validate the Source UDF Configuration of the incorporated WorkflowStateDefinitionId
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId">Source WorkflowStateDefinitionId</param>
    ''' <returns>Boolean Value</returns>
    Private Function ValidateSourceUDFConfiguration(ByVal sWorkflowStateDefinitionId As String) As Boolean
        ' Runs two existence checks in sequence. The first finds configurations whose UDF has no
        ' TitleDefinition at all; the second finds configurations whose UDF is flagged Unused=1.
        ' Either hit returns False at once; otherwise the result is True.
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        ' Stays True unless one of the queries returns a row.
        Dim retVal = True
        Dim result As Object
        Try
            sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
            sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
            sSql.Append("SET @WorkflowStateDefinitionId=? ")
            sSql.Append("SET @ProjectId='00000000-0000-0000-0000-000000000000' ")
            ' The inner LEFT JOIN keeps configurations whose ProjectUDF has no TitleDefinition
            ' row, leaving Item null. The outer filter keeps only those rows that also carry the
            ' fixed @ProjectId. Process definitions are not filtered on Deleted here, unlike in
            ' the project checks.
            sSql.Append("SELECT 1 FROM ( ")
            sSql.Append("SELECT distinct wpd.WorkflowProcessDefinitionId, wps.Name as ProcessStepName, wpd.Name as ProcessDefinitionName, td.Item, wpsc.ProjectId ")
            sSql.Append("FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId AND wpsc.Deleted=0x0 ")
            sSql.Append("LEFT JOIN TitleDefinition td  WITH (NOLOCK) ON td.Item=wpsc.ProjectUDF ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId) dtSource ")
            sSql.Append("WHERE Item is null AND ProjectId=@ProjectId")

            alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId1", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            result = DBAccess.ExecuteScalar(sSql.ToString(), alParaList, CommandType.Text, 0)
            ' Any non-Nothing scalar means at least one such row exists. The code treats Nothing
            ' as no match.
            If result IsNot Nothing Then
                Return False
            Else
                ' Replacing the whole current text with an empty string clears the builder, so the
                ' second batch does not concatenate onto the first.
                sSql.Replace(sSql.ToString(), String.Empty)
                sSql.Append("DECLARE @Source_Count AS INT ")
                sSql.Append("DECLARE @Target_Count AS INT ")
                sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
                sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
                sSql.Append("SET @WorkflowStateDefinitionId=? ")
                sSql.Append("SELECT 1 ")
                sSql.Append("FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
                sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
                sSql.Append("INNER JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId AND wpsc.Deleted=0x0 ")
                ' The inner JOIN keeps only configurations whose UDF exists but is marked
                ' Unused=1. No ProjectId filter applies here, so configurations for every project
                ' are checked.
                sSql.Append("JOIN TitleDefinition td  WITH (NOLOCK) ON td.Item=wpsc.ProjectUDF AND td.Unused=1 ")
                sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId ")

                ' A new list is created so that the earlier parameter is not sent again with the
                ' second batch.
                alParaList = New ArrayList
                alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
                result = DBAccess.ExecuteScalar(sSql.ToString(), alParaList, CommandType.Text, 0)
                If result IsNot Nothing Then
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
        ' Reached only when both queries returned Nothing.
        Return retVal
    End Function

    ''' <summary>
    '''  Validate the Source ProjectBasedUDF Configuration of the incorporated WorkflowStateDefinitionId
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId">Source WorkflowStateDefinitionId</param>
    ''' <returns>Boolean Value</returns>
    Private Function ValidateSourceProjectBasedUDF(ByVal sWorkflowStateDefinitionId As String) As Boolean
        ' Fails when any configuration carrying the fixed @ProjectId references a UDF whose
        ' TitleDefinition AssociatedEntity is something other than 'PRJ'. It uses the same filter
        ' as _ValidateSourceProjectBasedUDF but only reports whether a row exists.
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        Dim retVal = True
        Dim result As Object
        Try
            sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
            sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
            sSql.Append("SET @WorkflowStateDefinitionId=? ")
            sSql.Append("SET @ProjectId='00000000-0000-0000-0000-000000000000' ")
            sSql.Append("SELECT 1 FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER  JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId AND wpsc.Deleted=0x0 ")
            sSql.Append("AND wpsc.ProjectId=@ProjectId ")
            ' The inner join drops configurations whose UDF has no TitleDefinition row, so a
            ' missing UDF does not fail this check. ValidateSourceUDFConfiguration covers that
            ' case instead.
            sSql.Append("JOIN TitleDefinition td  WITH (NOLOCK) ON td.Item=wpsc.ProjectUDF AND td.AssociatedEntity!='PRJ' ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId ")

            alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId1", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            result = DBAccess.ExecuteScalar(sSql.ToString(), alParaList, CommandType.Text, 0)
            ' A returned row means at least one configuration uses a UDF that is not
            ' project-based.
            If result IsNot Nothing Then
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Runs the same query as ValidateSourceProjectBasedUDF but reads every matching row and
    ''' records one error per distinct process definition and step name pair. Nothing is returned;
    ''' the results accumulate in oErrorDetailsDs.
    ''' </summary>
    Private Sub _ValidateSourceProjectBasedUDF(ByVal sWorkflowStateDefinitionId As String)
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sValue As String = String.Empty
        Try
            sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
            sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
            sSql.Append("SET @WorkflowStateDefinitionId=? ")
            sSql.Append("SET @ProjectId='00000000-0000-0000-0000-000000000000' ")
            sSql.Append("SELECT distinct wpd.WorkflowProcessDefinitionId, wpd.Name as ProcessDefinitionName, wps.Name as ProcessStepName ")
            sSql.Append("FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER  JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId AND wpsc.Deleted=0x0 ")
            sSql.Append("AND wpsc.ProjectId=@ProjectId ")
            sSql.Append("JOIN TitleDefinition td  WITH (NOLOCK) ON td.Item=wpsc.ProjectUDF AND td.AssociatedEntity!='PRJ' ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId ")

            alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId1", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            ' Because the reader is opened with CommandBehavior.CloseConnection, closing it in
            ' Finally also closes its connection.
            dr = DBAccess.ExecuteReader(sSql.ToString(), alParaList, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While dr.Read()
                ' Column 2 is the step name, which is passed into the message fetched by key from
                ' GetDStrings. Column 1, the process definition name, and column 0, its id,
                ' identify the error entry under PROCESS_DEFINITION.
                sValue = GetDStrings("42811", dr.GetValue(2).ToString(), "", "")
                AddToDataSet(oErrorDetailsDs, dr.GetValue(1).ToString(), sValue, PROCESS_DEFINITION, dr.GetValue(0).ToString())
            End While
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If dr IsNot Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
    End Sub


    Private Sub _ValidateSourceUDFConfiguration(ByVal sWorkflowStateDefinitionId As String)
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As ArrayList = Nothing
        Dim dr As IDataReader = Nothing
        Dim sValue As String = String.Empty
        Try
            sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
            sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
            sSql.Append("SET @WorkflowStateDefinitionId=? ")
            sSql.Append("SET @ProjectId='00000000-0000-0000-0000-000000000000' ")
            ' The outer SELECT narrows the distinct inner rows to the three columns read below.
            ' Because Item and ProjectId are part of the inner DISTINCT, the same step can appear
            ' once for each distinct UDF or project combination.
            sSql.Append("SELECT WorkflowProcessDefinitionId, ProcessDefinitionName, ProcessStepName FROM ( ")
            sSql.Append("SELECT distinct wpd.WorkflowProcessDefinitionId, wps.Name as ProcessStepName, wpd.Name as ProcessDefinitionName, td.Item, wpsc.ProjectId ")
            sSql.Append("FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId AND wpsc.Deleted=0x0 ")
            sSql.Append("LEFT JOIN TitleDefinition td  WITH (NOLOCK) ON td.Item=wpsc.ProjectUDF ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId) dtSource ")
            sSql.Append("WHERE Item is null and ProjectId=@ProjectId ")
            alParaList = New ArrayList
            alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId1", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            dr = DBAccess.ExecuteReader(sSql.ToString(), alParaList, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While dr.Read()
                ' Column 2 (step name) feeds the message. Columns 1 and 0 give the process
                ' definition name and id for the error row.
                sValue = GetDStrings("42809", dr.GetValue(2).ToString(), "", "")
                AddToDataSet(oErrorDetailsDs, dr.GetValue(1).ToString(), sValue, PROCESS_DEFINITION, dr.GetValue(0).ToString())
            End While
            ' The first reader is closed before the second query runs. IsClosed guards against
            ' closing it twice; the Finally block closes whichever reader is current at that
            ' point.
            If dr IsNot Nothing AndAlso dr.IsClosed = False Then
                dr.Close()
                dr.Dispose()
            End If
            ' Resources are released between the two queries, and the same DBAccess instance is
            ' then reused for the second ExecuteReader.
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()

            ' Clears the first batch so the second one starts from an empty builder.
            sSql.Replace(sSql.ToString(), String.Empty)
            sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
            sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
            sSql.Append("SET @WorkflowStateDefinitionId=? ")
            sSql.Append("SELECT distinct wpd.WorkflowProcessDefinitionId, wpd.Name as ProcessDefinitionName, wps.Name as ProcessStepName  ")
            sSql.Append("FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId AND wpsc.Deleted=0x0 ")
            ' The inner JOIN keeps only UDFs marked Unused=1, for configurations of any project.
            sSql.Append("JOIN TitleDefinition td  WITH (NOLOCK) ON td.Item=wpsc.ProjectUDF AND td.Unused=1 ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId ")
            alParaList = New ArrayList
            alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId1", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            dr = DBAccess.ExecuteReader(sSql.ToString(), alParaList, CommandType.Text, CommandBehavior.CloseConnection, 0)
            While dr.Read()
                ' Each row produced by the Unused=1 query is recorded with its own message key,
                ' kept separate from the missing-UDF rows above.
                sValue = GetDStrings("42810", dr.GetValue(2).ToString(), "", "")
                AddToDataSet(oErrorDetailsDs, dr.GetValue(1).ToString(), sValue, PROCESS_DEFINITION, dr.GetValue(0).ToString())
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Closes the second reader, or the first one when the failure happened before the
            ' second query opened.
            If dr IsNot Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
    End Sub


    ''' <summary>
    '''  Validate the Source Project Configuration of the incorporated WorkflowStateDefinitionId
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId">Source WorkflowStateDefinitionId</param>
    Private Sub _ValidateSourceProjectConfiguration(ByVal sWorkflowStateDefinitionId As String)
        ' Lists the project configurations whose specific project has no non-deleted Project row
        ' and records an error for each one. This is the row-level counterpart of the count
        ' comparison in ValidateSourceProjectConfiguration.
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sValue As String = String.Empty
        Try
            sSql.Append("DECLARE @ProjectId AS UNIQUEIDENTIFIER ")
            sSql.Append("DECLARE @WorkflowStateDefinitionId AS UNIQUEIDENTIFIER ")
            sSql.Append("SET @ProjectId='00000000-0000-0000-0000-000000000000' ")
            sSql.Append("SET @WorkflowStateDefinitionId=? ")
            sSql.Append("SELECT WorkflowProcessDefinitionId, ProcessDefinitionName, ProcessStepName FROM ( ")
            sSql.Append("SELECT Distinct wpsc.ProjectId, p.CreatedOn, wpd.WorkflowProcessDefinitionId, wpd.Name as ProcessDefinitionName, wps.Name as ProcessStepName ")
            sSql.Append("FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
            sSql.Append("INNER JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.WFProcessId=wpd.WorkflowProcessDefinitionId and wps.Deleted=0x0 ")
            sSql.Append("INNER JOIN WorkflowProcessStepPrjConfig wpsc  WITH (NOLOCK) ON wpsc.ProcessStepId=wps.ProcessStepId and wpsc.Deleted=0x0 ")
            sSql.Append("AND wpsc.ProjectId!=@ProjectId ")
            ' The LEFT JOIN keeps every configuration. When no Project row with Deleted=0 matches,
            ' p.CreatedOn comes back null.
            sSql.Append("LEFT JOIN Project p  WITH (NOLOCK) ON wpsc.ProjectId=p.ProjectId and p.Deleted=0 ")
            sSql.Append("WHERE wpd.WorkflowStateDefinitionId=@WorkflowStateDefinitionId and wpd.Deleted=0x0)dtSource ")
            ' Keeps only rows where CreatedOn is null, which is what the left join produces for a
            ' missing or deleted project. Since ProjectId is part of the inner DISTINCT, a step
            ' that references two missing projects yields two rows.
            sSql.Append("WHERE CreatedOn is Null ")

            alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId1", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            dr = DBAccess.ExecuteReader(sSql.ToString(), alParaList, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While dr.Read()
                ' Step name (column 2) goes into the message, and the process definition name and
                ' id (columns 1 and 0) identify the entry.
                sValue = GetDStrings("42808", dr.GetValue(2).ToString(), "", "")
                AddToDataSet(oErrorDetailsDs, dr.GetValue(1).ToString(), sValue, PROCESS_DEFINITION, dr.GetValue(0).ToString())
            End While
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If dr IsNot Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
    End Sub

    ''' <summary>
    '''  Validate Step UDF Participant Assignment Configuration of the incorporated WorkflowStateDefinitionId
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId">Source WorkflowStateDefinitionId</param>
    Private Sub _ValidateStepUDFParticipantAssignment(ByVal sWorkflowStateDefinitionId As String)
        ' For each non-deleted step whose participant type is 'UDF', checks the TitleDefinition
        ' entity of the participant code and asks HasInvalidUDFAssignment about the state
        ' definition's Entity. Each failing check adds an entry with the same message, so one step
        ' can add two entries and a process definition can collect one per failing step.
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sValue As String = String.Empty
        Dim processDefinitionId As String
        Dim processParticipantAssociatedEntity As String
        Dim processParticipantUDFEntity As String
        Try
            With sSql
                'JOINING WorkflowProcessDefinition ON wsd.Name = wpd.Name is replaced with that of WorkflowStateDefinitionId,
                'that's because during retrieval no two process definition can exists with same name in an active WorkflowStateDefinition version
                .Append("select wpd.WorkflowProcessDefinitionID, wps.ProcessStepID, wps.ParticipantCode, td.AssociatedEntity, wsd.Entity ")
                .Append(" from WorkflowProcessDefinition wpd  WITH (NOLOCK) inner join WorkflowProcessStep wps  WITH (NOLOCK) ")
                ' Only steps with ParticipantType 'UDF' are read; other participant types are
                ' never checked here.
                .Append(" on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0 and wps.ParticipantType = 'UDF' ")
                .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                ' The outer join keeps steps whose ParticipantCode has no TitleDefinition, so
                ' AssociatedEntity comes back as DBNull for them.
                .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wps.ParticipantCode = td.Item ")
                .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")

                alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            End With
            dr = DBAccess.ExecuteReader(sSql.ToString(), alParaList, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While dr.Read()
                processDefinitionId = dr.GetValue(0).ToString()
                ' A DBNull value turns into an empty string through ToString, and ToUpper makes
                ' the comparison below case-insensitive. For example, 'res' passes as RES.
                processParticipantAssociatedEntity = dr.GetValue(3).ToString().ToUpper()
                processParticipantUDFEntity = dr.GetValue(4).ToString().ToUpper()
                'AssociatedEntity must belong to one of RES,ROL or CON
                If Not processParticipantAssociatedEntity = "RES" And Not processParticipantAssociatedEntity = "ROL" And Not processParticipantAssociatedEntity = "CON" Then
                    sValue = hColStrings.Item("42489").ToString()
                    AddToDataSet(oErrorDetailsDs, GetProcessName(processDefinitionId, Validate.IdType.ProcessDefinitionId), sValue, PROCESS_DEFINITION, processDefinitionId)
                End If
                ' This check runs for every row, whatever the result above, using the uppercased
                ' Entity of the state definition.
                If HasInvalidUDFAssignment(sWorkflowStateDefinitionId, processParticipantUDFEntity) Then
                    sValue = hColStrings.Item("42489").ToString()
                    AddToDataSet(oErrorDetailsDs, GetProcessName(processDefinitionId, Validate.IdType.ProcessDefinitionId), sValue, PROCESS_DEFINITION, processDefinitionId)
                End If
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If dr IsNot Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
    End Sub
    ''' <summary>
    '''  Validate Step UDF Participant Escalation Configuration of the incorporated WorkflowStateDefinitionId
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId">Source WorkflowStateDefinitionId</param>
    Private Sub _ValidateStepUDFParticipantEscalation(ByVal sWorkflowStateDefinitionId As String)
        ' Applies the same two checks as _ValidateStepUDFParticipantAssignment, but to escalation
        ' participants of type 'UDF' on non-deleted steps, using its own message and
        ' HasInvalidUDFEscalation.
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sValue As String = String.Empty
        Dim processDefinitionId As String
        Dim processParticipantAssociatedEntity As String
        Dim processParticipantUDFEntity As String
        Try
            With sSql
                'JOINING WorkflowProcessDefinition ON wsd.Name = wpd.Name is replaced with that of WorkflowStateDefinitionId,
                'that's because during retrieval no two process definition can exists with same name in an active WorkflowStateDefinition version
                .Append(" select wpd.WorkflowProcessDefinitionID, wps.ProcessStepID, wpe.ParticipantCode, td.AssociatedEntity, wsd.Entity ")
                .Append(" from WorkflowProcessDefinition wpd  WITH (NOLOCK)  ")
                .Append(" inner join WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0  ")
                ' One row is produced for each non-deleted UDF escalation, so a step with several
                ' escalations is checked and reported several times.
                .Append(" inner join WorkflowProcessEscalation wpe  WITH (NOLOCK) on wps.ProcessStepID = wpe.ProcessStepID and wpe.Deleted = 0x0 and wpe.ParticipantType = 'UDF'  ")
                .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpe.ParticipantCode = td.Item  ")
                .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0  ")

                alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            End With
            dr = DBAccess.ExecuteReader(sSql.ToString(), alParaList, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While dr.Read()
                processDefinitionId = dr.GetValue(0).ToString()
                processParticipantAssociatedEntity = dr.GetValue(3).ToString().ToUpper()
                processParticipantUDFEntity = dr.GetValue(4).ToString().ToUpper()
                'AssociatedEntity must belong to one of RES,ROL or CON
                If Not processParticipantAssociatedEntity = "RES" And Not processParticipantAssociatedEntity = "ROL" And Not processParticipantAssociatedEntity = "CON" Then
                    sValue = hColStrings.Item("42490").ToString()
                    AddToDataSet(oErrorDetailsDs, GetProcessName(processDefinitionId, Validate.IdType.ProcessDefinitionId), sValue, PROCESS_DEFINITION, processDefinitionId)
                End If
                ' Evaluated for every escalation row, independently of the AssociatedEntity check,
                ' and may add a second entry with the same message.
                If HasInvalidUDFEscalation(sWorkflowStateDefinitionId, processParticipantUDFEntity) Then
                    sValue = hColStrings.Item("42490").ToString()
                    AddToDataSet(oErrorDetailsDs, GetProcessName(processDefinitionId, Validate.IdType.ProcessDefinitionId), sValue, PROCESS_DEFINITION, processDefinitionId)
                End If
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If dr IsNot Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
    End Sub

    ''' <summary>
    '''  Validate Step UDF Participant Notification Configuration of the incorporated WorkflowStateDefinitionId
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId">Source WorkflowStateDefinitionId</param>
    Private Sub _ValidateStepUDFParticipantNotification(ByVal sWorkflowStateDefinitionId As String)
        ' Applies the same two checks to notification participants of type 'UDF' on non-deleted
        ' steps, using its own message and HasInvalidUDFNotification.
        Dim sSql As New StringBuilder
        Dim DBAccess As New DBAccess
        Dim alParaList As New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sValue As String = String.Empty
        Dim processDefinitionId As String
        Dim processParticipantAssociatedEntity As String
        Dim processParticipantUDFEntity As String
        Try
            With sSql
                'JOINING WorkflowProcessDefinition ON wsd.Name = wpd.Name is replaced with that of WorkflowStateDefinitionId,
                'that's because during retrieval no two process definition can exists with same name in an active WorkflowStateDefinition version
                .Append("select wpd.WorkflowProcessDefinitionID, wps.ProcessStepID, wpn.ParticipantCode, td.AssociatedEntity, wsd.Entity ")
                .Append(" from WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
                .Append(" inner join WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0  ")
                ' One row is produced for each non-deleted UDF notification, so every notification
                ' of a step is checked separately.
                .Append(" inner join WorkflowProcessNotification wpn  WITH (NOLOCK) on wps.ProcessStepID = wpn.ProcessStepID and wpn.Deleted = 0x0  and wpn.ParticipantType = 'UDF' ")
                .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpn.ParticipantCode = td.Item ")
                .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")

                alParaList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
            End With
            dr = DBAccess.ExecuteReader(sSql.ToString(), alParaList, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While dr.Read()
                processDefinitionId = dr.GetValue(0).ToString()
                processParticipantAssociatedEntity = dr.GetValue(3).ToString().ToUpper()
                processParticipantUDFEntity = dr.GetValue(4).ToString().ToUpper()
                'AssociatedEntity must belong to one of RES,ROL or CON
                If Not processParticipantAssociatedEntity = "RES" And Not processParticipantAssociatedEntity = "ROL" And Not processParticipantAssociatedEntity = "CON" Then
                    sValue = hColStrings.Item("42491").ToString()
                    AddToDataSet(oErrorDetailsDs, GetProcessName(processDefinitionId, Validate.IdType.ProcessDefinitionId), sValue, PROCESS_DEFINITION, processDefinitionId)
                End If
                ' Runs for every notification row. A failure here adds an entry even if the
                ' AssociatedEntity check already added one for the same row.
                If HasInvalidUDFNotification(sWorkflowStateDefinitionId, processParticipantUDFEntity) Then
                    sValue = hColStrings.Item("42491").ToString()
                    AddToDataSet(oErrorDetailsDs, GetProcessName(processDefinitionId, Validate.IdType.ProcessDefinitionId), sValue, PROCESS_DEFINITION, processDefinitionId)
                End If
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If dr IsNot Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            ' The reader is opened with CloseConnection, so the connection is already closed by
            ' the lines above before DBAccess releases its remaining objects.
            If DBAccess IsNot Nothing Then DBAccess.ReleaseObjects()
        End Try
    End Sub

End Class
End Namespace
