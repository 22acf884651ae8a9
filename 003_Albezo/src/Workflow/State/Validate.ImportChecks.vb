' Runs the database and XML helper queries that validate a workflow state definition and check an
' imported workflow package. Some methods read the definition's auto-transition fields, its
' process steps with split decisions, and the statuses a split step still lets complete. Others
' load the XML data and schema stored for an import into DataSets, compare table shapes, and match
' imported state codes against the lookup values for the entity and field named in the import.
' Each database method creates its own DBAccess, binds parameters in the order of the ? markers,
' and calls ReleaseObjects in Finally. Failures are rethrown as a new Exception with the original
' message.
Imports System.Collections
Imports System.Web
Imports System.Xml
Imports System.Text
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices

Imports System.Collections.Generic
Imports Albezo.CommonServices.Errors
Imports System.IO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.WorkingDays


Namespace Workflow.State

    Partial Public Class Validate

        ''' <summary>
        ''' Builds a string of state step names, each followed by the captions of the
        ''' auto-transition fields it uses that are not open to this definition's request type,
        ''' formatted as "Step|Caption,Caption||Step2|Caption". The grouping in the loop below
        ''' depends on the query's ORDER BY Name.
        ''' </summary>
        Private Function GetUDFNotAccessible(ByVal sWorkflowStateDefinitionId As String) As String
            Dim sbSql As New StringBuilder
            Dim oDBAccess As New DBAccess
            Dim arVariableValues As New ArrayList
            ' The "Type" filter value of the definition is the request type that
            ' UDFRequestTypeAccess rows are matched against in the last subquery.
            Dim sType As String = GetFilterValue(sWorkflowStateDefinitionId, "Type")
            Dim dr As IDataReader = Nothing
            Dim sResults As New StringBuilder
            Dim sField As String = String.Empty
            Dim sCode As String = String.Empty
            Dim sText As String = String.Empty
            Try
                sCode = "RequestCode"
                sText = "RequestText"
                'UDF Saved in State Step 
                'Exclude UDF 'RequestCode' and 'RequestText'
                sbSql.Append("SELECT  distinct Name, Case when (td.PageContentId is null or bCustomCaption=1) THEN td.Caption else ")
                ' The caption is the field's own caption when it has no PageContentId or
                ' bCustomCaption is set. Otherwise it is the page content for the current
                ' language, falling back to ContentShort and then to a single space.
                sbSql.Append("ISNULL((Select ISNULL(ISNULL(p.ContentITD, p.ContentShort), ' ') as ContentShort ")
                sbSql.Append("From PageContent P  WITH (NOLOCK) WHERE p.PageContentId = td.PageContentId AND p.Language = ?), ' ') END  As Caption ")
                ' FieldType holds every field named by a non-deleted auto-transition config on a
                ' non-deleted step of this definition, paired with that step's name.
                sbSql.Append("FROM (SELECT wat.Field, wss.Name FROM WorkflowAutoTransitionConfig wat  WITH (NOLOCK) JOIN ")
                sbSql.Append("WorkflowStateStep wss  WITH (NOLOCK) ON wss.StateStepId=wat.StateStepId ")
                sbSql.Append("WHERE wat.Deleted=0 AND wat.Field is NOT NULL AND wat.StateStepId IN(")
                sbSql.Append("SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) ")
                sbSql.Append("WHERE  WorkflowStateDefinitionId=? and Deleted=0)) FieldType ")
                sbSql.Append("JOIN TitleDefinitionDescription td   WITH (NOLOCK) ON td.Item=FieldType.Field ")

                ' A field is dropped when it is in the accessible set. That set is the in-use
                ' RequestCode/RequestText items with no UDFRequestTypeAccess row at all, plus the
                ' in-use fields that have an access row for this request type.
                sbSql.Append("WHERE Field NOT  IN(SELECT td.Item ")
                sbSql.Append("FROM TitleDefinitionDescription td   WITH (NOLOCK) JOIN ")
                sbSql.Append("TitleDefinition t  WITH (NOLOCK) ON td.Item=t.Item and t.Unused=0 ")
                sbSql.Append("WHERE (td.Item like '" & sCode & "%' or td.Item ")
                sbSql.Append("like '" & sText & "%') " _
                        & "AND td.Item NOT IN (SELECT Field FROM UDFRequestTypeAccess  WITH (NOLOCK) WHERE Field in " _
                        & "(SELECT Item  FROM TitleDefinitionDescription  WITH (NOLOCK) WHERE Item like '" & sCode & "%' or Item like '" & sText & "%')) " _
                        & "UNION " _
                        & "SELECT udf.Field " _
                        & "FROM UDFRequestTypeAccess udf  WITH (NOLOCK) JOIN TitleDefinitionDescription td  WITH (NOLOCK) ON udf.Field=td.Item " _
                        & "JOIN TitleDefinition t  WITH (NOLOCK) ON t.Item=td.Item and t.UnUsed=0 " _
                        & "WHERE RequestType=?) ORDER BY Name")
                ' The three values are bound by position, so this order must match the ? markers:
                ' language in the caption subquery, then the definition id, then the request type.
                arVariableValues.Add(New CPDBParameter("@Language", DbType.String, oGlobal.LangId))
                arVariableValues.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
                arVariableValues.Add(New CPDBParameter("@RequestType", DbType.String, sType))
                dr = oDBAccess.ExecuteReader(sbSql.ToString, arVariableValues, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' Column 0 is the step name and column 1 the caption. Rows (StepA, Cost), (StepA,
                ' Region), (StepB, Cost) produce "StepA|Cost,Region||StepB|Cost".
                While dr.Read()
                    ' The comparison ignores case, so step names that differ only in case are
                    ' joined into one group.
                    If String.Compare(sField, dr.GetString(0), True) <> 0 Then
                        sField = dr.GetString(0)
                        If sResults.Length > 0 Then
                            sResults.Append("||" & dr.GetString(0) & "|" & dr.GetString(1))
                        Else
                            sResults.Append(dr.GetString(0) & "|" & dr.GetString(1))
                        End If
                    Else
                        ' Same step as the previous row, so only the caption is added to that
                        ' step's list.
                        sResults.Append("," & dr.GetString(1))
                    End If
                End While

                ' With no rows the builder is still empty and the method returns String.Empty.
                If sResults.ToString.Length > 0 Then
                    Return sResults.ToString
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                ' Only the message and the caught exception's inner exception are carried over,
                ' not the caught exception itself.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader was opened with CommandBehavior.CloseConnection, so closing it also
                ' closes its connection.
                If Not dr Is Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Runs the same filtering as GetUDFNotAccessible without captions or language. It only
        ''' answers whether at least one inaccessible field remains, so it needs two parameters, in
        ''' ? order: definition id, then request type.
        ''' </summary>
        Private Function isAnyUDFNotAccessible(ByVal sWorkflowStateDefinitionId As String) As Boolean
            Dim sbSql As New StringBuilder
            Dim oDBAccess As New DBAccess
            Dim arVariableValues As New ArrayList
            Dim sType As String = GetFilterValue(sWorkflowStateDefinitionId, "Type")
            Dim sCode As String = String.Empty
            Dim sText As String = String.Empty
            Try
                sCode = "RequestCode"
                sText = "RequestText"
                'UDF Saved in State Step
                sbSql.Append("SELECT Field FROM (SELECT Field FROM WorkflowAutoTransitionConfig WHERE Deleted=0 AND Field is NOT NULL AND StateStepId IN( ")
                sbSql.Append("SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? and Deleted=0)) FieldType ")
                sbSql.Append("JOIN TitleDefinitionDescription td   WITH (NOLOCK) ON td.Item=FieldType.Field ")
                sbSql.Append("WHERE Field NOT  IN(SELECT td.Item ")
                sbSql.Append("FROM TitleDefinitionDescription td   WITH (NOLOCK) JOIN ")
                sbSql.Append("TitleDefinition t  WITH (NOLOCK) ON td.Item=t.Item and t.Unused=0 ")
                sbSql.Append("WHERE (td.Item like '" & sCode & "%' or td.Item ")
                sbSql.Append("like '" & sText & "%') " _
                        & "AND td.Item NOT IN (SELECT Field FROM UDFRequestTypeAccess  WITH (NOLOCK) WHERE Field in " _
                        & "(SELECT Item  FROM TitleDefinitionDescription  WITH (NOLOCK) WHERE Item like '" & sCode & "%' or Item like '" & sText & "%')) " _
                        & "UNION " _
                        & "SELECT udf.Field " _
                        & "FROM UDFRequestTypeAccess udf  WITH (NOLOCK) JOIN TitleDefinitionDescription td  WITH (NOLOCK) ON udf.Field=td.Item " _
                        & "JOIN TitleDefinition t  WITH (NOLOCK) ON t.Item=td.Item and t.UnUsed=0 " _
                        & "WHERE RequestType=?)")
                arVariableValues.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
                arVariableValues.Add(New CPDBParameter("@RequestType", DbType.String, sType))

                ' ExecuteScalar gives Nothing when the query returns no rows. Field is filtered to
                ' NOT NULL, so any returned row yields a non-Nothing value and True.
                If oDBAccess.ExecuteScalar(sbSql.ToString, arVariableValues, CommandType.Text, 0) IsNot Nothing Then
                    Return True
                End If

                Return False

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function


        ''' <summary>
        ''' Returns, as strings, the distinct ids of non-deleted process steps that have non-deleted
        ''' split decisions of DecisionType "2" or "3". Only steps in non-deleted process
        ''' definitions of this state definition are included. With none, the result is an empty
        ''' ArrayList.
        ''' </summary>
        Private Function GetStepsWithSplits(ByVal sWorkflowStateDefinitionId As String) As ArrayList
            Dim sbSql As New StringBuilder
            Dim oDBAccess As New DBAccess
            Dim arVariableValues As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim arResults As New ArrayList
            Try
                sbSql.Append("SELECT Distinct ProcessStepId FROM WorkflowProcessSplitDecision WHERE  ProcessStepId IN (")
                sbSql.Append("SELECT ProcessStepId FROM WorkflowProcessStep wps  WITH (NOLOCK) WHERE WFProcessId IN(")
                sbSql.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? ")
                sbSql.Append("AND Deleted=0) AND Deleted=0) AND Deleted=0 AND (DecisionType=? OR DecisionType=?)")

                arVariableValues.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
                ' These two values fill the two DecisionType ? markers by position. The parameter
                ' names are not referenced by the SQL.
                arVariableValues.Add(New CPDBParameter("@DecisionType1", DbType.String, "2"))
                arVariableValues.Add(New CPDBParameter("@DecisionType2", DbType.String, "3"))

                dr = oDBAccess.ExecuteReader(sbSql.ToString, arVariableValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                While dr.Read()
                    ' GetValue(0).ToString turns each step id into its string form for the caller.
                    arResults.Add(dr.GetValue(0).ToString)
                End While

                Return arResults

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dr Is Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function


        ''' <summary>
        ''' Runs one T-SQL batch that lists the descriptions of completable statuses still reachable
        ''' from a split step, given its split decisions. The result is a comma-separated string of
        ''' descriptions, or empty.
        ''' </summary>
        Private Function CheckSplitConfiguration(ByVal sProcessStepId As String) As String
            Dim sbSql As New StringBuilder
            Dim oDBAccess As New DBAccess
            Dim arVariableValues As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim sbResults As New StringBuilder
            Try
                sbSql.Append("DECLARE @bHas_NotEqual AS Integer ")
                sbSql.Append("DECLARE @ProcessStepId AS uniqueidentifier ")
                sbSql.Append("DECLARE @StepToProcessId AS uniqueidentifier ")
                sbSql.Append("DECLARE @IsStatusBasedOnPreviousStep As Integer ")
                sbSql.Append("DECLARE @Count As Integer ")
                sbSql.Append("DECLARE @DecisionValue as Varchar(255) ")

                ' This is the only ? in the batch. The id is copied into @ProcessStepId so every
                ' later statement can reuse it.
                sbSql.Append("SET @ProcessStepId=? ")

                'check if split decisions exist
                sbSql.Append("SELECT @bHas_NotEqual=Count(1)  FROM WorkflowProcessSplitDecision  WITH (NOLOCK) WHERE ProcessStepId=@ProcessStepId and Condition=2 and Deleted=0 ")
                sbSql.Append("SELECT @IsStatusBasedOnPreviousStep=Count(1) FROM WorkflowProcessSplitDecision  WITH (NOLOCK) ")
                sbSql.Append("WHERE ProcessStepId=@ProcessStepId and DecisionType=3 and Deleted=0 ")

                ' When the step has any DecisionType=3 decision, statuses are taken from the step
                ' that transitions into it. Without such a decision, or with no incoming
                ' transition, the step itself is used.
                sbSql.Append("IF @IsStatusBasedOnPreviousStep > 0 BEGIN ")
                ' If several non-deleted transitions lead to the step, the variable ends up
                ' holding one of their FromStepId values.
                sbSql.Append("SELECT @StepToProcessId=FromStepId FROM WorkflowProcessStepTransition WHERE ToStepId=@ProcessStepId and Deleted=0 ")
                sbSql.Append("IF @StepToProcessId is  NULL ")
                ' -- if "Apply Initial Status" , then no splits
                sbSql.Append("SET @StepToProcessId=@ProcessStepId ")
                sbSql.Append("END ")
                sbSql.Append("ELSE ")
                sbSql.Append("SET @StepToProcessId=@ProcessStepId ")


                'Check if 1 Not Equal
                sbSql.Append("IF @bHas_NotEqual>0 and @bHas_NotEqual<2 BEGIN ")
                ' With exactly one Condition=2 decision, these are the completable statuses for
                ' the source step's shape that meet the eligibility filter. Each status code must
                ' equal a Condition=2 decision value and must not be used by any other-condition
                ' decision on the step.
                sbSql.Append("SELECT Description FROM WorkflowProcessStepState  WITH (NOLOCK) WHERE  AllowComplete=1 ")
                ' A status is eligible when it is not system-defined, or is COM on a UAS/SAS
                ' shape, or is a default escalation status while the source step has a CON
                ' escalation.
                sbSql.Append("AND (SystemDefined=0 OR (Code='COM' and ShapeCode in ('UAS','SAS')) OR (DefaultEscStatus=1 ")
                sbSql.Append("AND EXISTS(SELECT 1 FROM WorkflowProcessEscalation  WITH (NOLOCK) WHERE ProcessStepId=@StepToProcessId AND Type='CON' ))) ")
                sbSql.Append("AND ShapeCode=(SELECT StepType FROM WorkflowProcessStep  WITH (NOLOCK) WHERE  ProcessStepId=@StepToProcessId) ")
                sbSql.Append("AND ( Code IN(SELECT DecisionValue FROM WorkflowProcessSplitDecision  WITH (NOLOCK) WHERE ProcessStepId=@ProcessStepId ")
                sbSql.Append("AND Condition=2 AND Deleted=0 ) AND Code NOT IN(SELECT DecisionValue FROM WorkflowProcessSplitDecision  WITH (NOLOCK) ")
                sbSql.Append("WHERE ProcessStepId=@ProcessStepId AND Condition!=2 AND Deleted=0)) ")
                sbSql.Append("END ")

                'Handle 2 Not Equal
                sbSql.Append("ELSE IF @bHas_NotEqual>1 BEGIN ")
                ' Grouping by DecisionValue yields one row per distinct value, and the variables
                ' keep the values from one of those rows.
                sbSql.Append("SELECT @Count=Count(1), @DecisionValue=DecisionValue FROM WorkflowProcessSplitDecision  WITH (NOLOCK) ")
                sbSql.Append("WHERE ProcessStepId=@ProcessStepId and Condition=2 ")
                sbSql.Append("AND Deleted=0 Group By DecisionValue ")
                'Check if 2 Not Equals have same Decision Value
                sbSql.Append("IF @Count>1 BEGIN ")
                sbSql.Append("SELECT Description FROM WorkflowProcessStepState  WITH (NOLOCK) WHERE AllowComplete=1 ")
                sbSql.Append("AND (SystemDefined=0 OR (Code='COM' and ShapeCode in ('UAS','SAS')) OR (DefaultEscStatus=1 AND ")
                sbSql.Append("EXISTS(SELECT 1 FROM WorkflowProcessEscalation  WITH (NOLOCK) WHERE ProcessStepId=@StepToProcessId AND Type='CON' ))) ")
                sbSql.Append("AND ShapeCode=(SELECT StepType FROM WorkflowProcessStep  WITH (NOLOCK) WHERE  ProcessStepId=@StepToProcessId) ")
                sbSql.Append("AND Code=@DecisionValue ")
                sbSql.Append("END ")
                sbSql.Append("END ")

                'No Splits exist or no "not equals"
                sbSql.Append("ELSE ")
                sbSql.Append("BEGIN ")
                ' With no Condition=2 decisions, every eligible completable status is listed
                ' except codes used by the step's other-condition decisions.
                sbSql.Append("SELECT Description FROM WorkflowProcessStepState  WITH (NOLOCK) WHERE  AllowComplete=1 ")
                ' The tab supplies the whitespace between AND and EXISTS, because the next
                ' fragment starts without a space.
                sbSql.Append("AND (SystemDefined=0 OR (Code='COM' and ShapeCode in ('UAS','SAS')) OR (DefaultEscStatus=1 AND" & vbTab)
                sbSql.Append("EXISTS(SELECT 1 FROM WorkflowProcessEscalation  WITH (NOLOCK) WHERE ProcessStepId=@StepToProcessId AND Type='CON' ))) ")
                sbSql.Append("AND ShapeCode=(SELECT StepType FROM WorkflowProcessStep  WITH (NOLOCK) WHERE  ProcessStepId=@StepToProcessId) AND Code ")
                sbSql.Append("NOT IN(SELECT DecisionValue FROM WorkflowProcessSplitDecision  WITH (NOLOCK) WHERE ProcessStepId=@ProcessStepId AND Condition!=2 and Deleted=0) ")
                sbSql.Append("END ")

                ' The reader loops over whichever single SELECT branch the batch ran.
                arVariableValues.Add(New CPDBParameter("@ProcessStepId1", DbType.Guid, Utility.GetGUID(sProcessStepId)))

                dr = oDBAccess.ExecuteReader(sbSql.ToString, arVariableValues, CommandType.Text, CommandBehavior.CloseConnection, 0)
                While dr.Read()
                    ' A comma is written before each description and the first one is removed
                    ' afterwards. For example, "Open" then "Done" becomes ",Open,Done" and is
                    ' returned as "Open,Done".
                    sbResults.Append(",")
                    sbResults.Append(dr.GetValue(0).ToString)
                End While

                If sbResults.Length > 0 Then
                    Return sbResults.Remove(0, 1).ToString
                End If
                Return sbResults.ToString

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dr Is Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Parses an XML string into a new DataSet. The string is encoded to UTF-8 bytes, read back
        ''' through a StreamReader, and passed to an XmlReader that DataSet.ReadXml consumes.
        ''' </summary>
        Private Function MoveXMLintoDataset(ByVal strXML As String) As DataSet
            Dim bytes() As Byte
            Dim stmMyStream As MemoryStream = Nothing
            Dim stmMyReader As StreamReader = Nothing
            Dim dsData As New DataSet
            Try
                bytes = System.Text.Encoding.UTF8.GetBytes(strXML)
                stmMyStream = New MemoryStream(bytes)
                stmMyReader = New StreamReader(stmMyStream)
                Dim oSettings As New XmlReaderSettings
                ' With DTD processing prohibited, a DOCTYPE in the input raises an exception. With
                ' no XmlResolver, no external resources are fetched while parsing.
                oSettings.DtdProcessing = DtdProcessing.Prohibit
                oSettings.XmlResolver = Nothing
                Using oXmlReader As XmlReader = XmlReader.Create(stmMyReader, oSettings)
                    dsData.ReadXml(oXmlReader)
                End Using
                stmMyReader.Close()
                ' The returned reference is captured before Finally runs, so setting dsData to
                ' Nothing there does not affect what the caller receives.
                Return dsData
            Catch ex As Exception
                ' Unlike the database helpers, this wraps the caught exception itself as the inner
                ' exception.
                Throw New Exception(ex.Message, ex)
            Finally
                dsData = Nothing

                If Not stmMyReader Is Nothing Then
                    stmMyReader = Nothing
                End If

                If Not stmMyStream Is Nothing Then
                    stmMyStream = Nothing
                End If

            End Try
        End Function

        ''' <summary>
        ''' Reads the XMLData column stored for the import id and parses it with MoveXMLintoDataset.
        ''' Only the first row is used. When no row matches, the empty DataSet created at
        ''' declaration is returned.
        ''' </summary>
        Private Function LoadWorkflowImportedXMLData(ByVal strImportID As String) As DataSet
            Dim oDBAccess As New DBAccess
            Dim arrVariableValues As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim sbSql As String = String.Empty
            Dim sr As StreamReader = Nothing
            Dim dsData As New DataSet

            Try
                sbSql = " Select XMLData FROM ImportXML  WITH (NOLOCK) WHERE ImportID = ? "
                arrVariableValues.Add(New CPDBParameter("@ImportID", DbType.Guid, Utility.GetGUID(strImportID)))
                dr = oDBAccess.ExecuteReader(sbSql, arrVariableValues, CommandType.Text, CommandBehavior.CloseConnection, 0)

                If dr.Read Then
                    ' A database null becomes an empty string through ToString before it is
                    ' parsed.
                    dsData = MoveXMLintoDataset(dr.Item(0).ToString)
                End If

                dr.Close()
                Return dsData

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dsData = Nothing
                If Not dr Is Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If

                If Not sr Is Nothing Then
                    sr = Nothing
                End If

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Same read as LoadWorkflowImportedXMLData, but for the XMLSchema column. The stored
        ''' schema text goes through the same XML-to-DataSet conversion.
        ''' </summary>
        Private Function LoadWorkflowImportedXMLSchema(ByVal strImportID As String) As DataSet
            Dim oDBAccess As New DBAccess
            Dim arrVariableValues As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim sbSql As String = String.Empty
            Dim dsData As New DataSet

            Try
                sbSql = " Select XMLSchema FROM ImportXML  WITH (NOLOCK) WHERE ImportID = ? "
                arrVariableValues.Add(New CPDBParameter("@ImportID", DbType.Guid, Utility.GetGUID(strImportID)))
                dr = oDBAccess.ExecuteReader(sbSql, arrVariableValues, CommandType.Text, CommandBehavior.CloseConnection, 0)

                If dr.Read Then
                    dsData = MoveXMLintoDataset(dr.Item(0).ToString)
                End If
                dr.Close()
                Return dsData
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dsData = Nothing

                If Not dr Is Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns True as soon as any imported WorkflowStateStep code is missing from the database
        ''' lookup values. The lookup is built for the entity and field of the first
        ''' workflowstatedefinition row. It returns False when every code is found.
        ''' </summary>
        Private Function CheckStatesExistsance(oImportDataSet As DataSet) As Boolean
            Dim oDBAccess As New DBAccess
            Dim bnotExistance As Boolean = False
            Dim sbSql As New StringBuilder
            Dim strEntity As String
            Dim strField As String

            Dim oToProcessDataTable As DataTable
            Dim oToProcessDataRow As DataRow

            Dim tempDataSet As New DataSet
            Dim oFromProcessDataTable As New DataTable

            Dim oConfig As New StateConfiguration
            Try


                ' A workflowstatedefinition table with rows but no entity or field column fails
                ' here with an empty Exception. An empty table passes this check and then fails at
                ' Rows(0), which the Catch rewraps.
                If ((Not oImportDataSet.Tables("workflowstatedefinition").Columns.Contains("entity")) Or (Not oImportDataSet.Tables("workflowstatedefinition").Columns.Contains("field"))) And oImportDataSet.Tables("workflowstatedefinition").Rows.Count > 0 Then
                    Throw New Exception
                End If


                'Load imported states from XML DataSet
                strEntity = oImportDataSet.Tables("workflowstatedefinition").Rows(0).Item("entity")
                strField = oImportDataSet.Tables("workflowstatedefinition").Rows(0).Item("field")

                'Load Database States                
                tempDataSet = oDBAccess.ExecuteDataSet(oConfig.GetLookupStatement(strEntity, strField), Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

                ' When the lookup has no column named Code, its first column is renamed so the
                ' Select filter below can address it as Code.
                If tempDataSet.Tables(0).Columns("Code") Is Nothing Then
                    tempDataSet.Tables(0).Columns(0).ColumnName = "Code"
                End If

                oToProcessDataTable = oImportDataSet.Tables("WorkflowStateStep")
                oFromProcessDataTable = tempDataSet.Tables(0)

                For Each oToProcessDataRow In oToProcessDataTable.Rows
                    ' DataTable.Select compares strings case-insensitively unless the table's
                    ' CaseSensitive is set. With import codes A and B and a lookup holding only A,
                    ' B returns zero matches, so the method returns True.
                    If 1 > oFromProcessDataTable.Select("Code='" & oToProcessDataRow.Item("Code") & "'").Length Then
                        bnotExistance = True
                        Exit For
                    End If
                Next

                Return bnotExistance

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oConfig = Nothing

                oToProcessDataTable = Nothing
                oToProcessDataRow = Nothing

                tempDataSet = Nothing
                oFromProcessDataTable = Nothing

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Loads the import's XML by id, then lists every imported state step whose code is absent
        ''' from the lookup values for the import's entity and field. The missing rows go into a
        ''' "MissingStates" table that is added to the lookup DataSet, so the result holds the
        ''' lookup table at index 0 plus MissingStates.
        ''' </summary>
        Private Function FindNonExistsanceStates(ByVal strImportID As String) As DataSet
            Dim oDBAccess As New DBAccess
            Dim sbSql As New StringBuilder
            Dim strEntity As String
            Dim strField As String
            Dim i As Integer = 0
            Dim dsImportData As New DataSet

            Dim oToProcessDataTable As DataTable
            Dim oToProcessDataRow As DataRow
            Dim oMissingDt As New DataTable
            Dim oMissingRow As DataRow

            Dim tempDataSet As New DataSet
            Dim oFromProcessDataTable As New DataTable

            Dim oConfig As New StateConfiguration

            Try

                dsImportData = LoadWorkflowImportedXMLData(strImportID)
                ' Same column guard as CheckStatesExistsance, applied to the DataSet loaded from
                ' ImportXML.
                If ((Not dsImportData.Tables("workflowstatedefinition").Columns.Contains("entity")) Or (Not dsImportData.Tables("workflowstatedefinition").Columns.Contains("field"))) And dsImportData.Tables("workflowstatedefinition").Rows.Count > 0 Then
                    Throw New Exception
                End If

                ' MissingStates columns are filled by position below: code, name, entity, field.
                With oMissingDt.Columns
                    .Add("StateCode", Type.GetType("System.String"))
                    .Add("StateName", Type.GetType("System.String"))
                    .Add("Entity", Type.GetType("System.String"))
                    .Add("field", Type.GetType("System.String"))
                End With
                oMissingDt.TableName = "MissingStates"

                'Load imported states from XML DataSet
                strEntity = dsImportData.Tables("workflowstatedefinition").Rows(0).Item("entity")
                strField = dsImportData.Tables("workflowstatedefinition").Rows(0).Item("field")

                'Load Database States                
                tempDataSet = oDBAccess.ExecuteDataSet(oConfig.GetLookupStatement(strEntity, strField), Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

                If tempDataSet.Tables(0).Columns("Code") Is Nothing Then
                    tempDataSet.Tables(0).Columns(0).ColumnName = "Code"
                End If


                i = 0

                'Step1: First fill missing datatable with missing states
                oToProcessDataTable = dsImportData.Tables("WorkflowStateStep")
                oFromProcessDataTable = tempDataSet.Tables(0)

                For Each oToProcessDataRow In oToProcessDataTable.Rows
                    ' Unlike CheckStatesExistsance, the loop does not stop at the first miss. An
                    ' imported code that appears twice and is missing gives two rows.
                    If 1 > oFromProcessDataTable.Select("Code='" & oToProcessDataRow.Item("Code") & "'").Length Then
                        oMissingRow = oMissingDt.NewRow
                        oMissingRow(0) = oToProcessDataRow.Item("Code")
                        oMissingRow(1) = oToProcessDataRow.Item("Name")
                        oMissingRow(2) = strEntity
                        oMissingRow(3) = strField

                        ' i counts rows already inserted, so InsertAt(i) appends and keeps the
                        ' import order.
                        oMissingDt.Rows.InsertAt(oMissingRow, i)
                        oMissingDt.AcceptChanges()
                        i = i + 1
                    End If
                Next

                'Step2: Second add the missing table to the Dataset
                tempDataSet.Tables.Add(oMissingDt)
                ' After AcceptChanges, both the lookup rows and the missing-state rows are in the
                ' Unchanged state when returned.
                tempDataSet.AcceptChanges()
                Return tempDataSet

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                oConfig = Nothing

                oToProcessDataTable = Nothing
                oToProcessDataRow = Nothing

                tempDataSet = Nothing
                oFromProcessDataTable = Nothing

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns False when a source table, unless its name is in aTables2Exclude, has no
        ''' same-named destination table or has a different column count. It returns True otherwise.
        ''' Only column counts are compared. Extra destination tables are ignored, and an empty
        ''' source gives True.
        ''' </summary>
        Private Function Compare2DataSetSchema(xmlDataSetSource As DataSet, xmlDataSetDestination As DataSet, aTables2Exclude As ArrayList) As Boolean
            Dim asciiEncoding As New System.Text.ASCIIEncoding
            Dim strDataTableName As String
            Dim stmMyStream As System.IO.MemoryStream = Nothing
            Dim stmMyReader As System.IO.StreamReader = Nothing
            Dim i As Integer
            Dim bEqualsSchema As Boolean = True

            Try
                For i = 0 To xmlDataSetSource.Tables.Count - 1
                    strDataTableName = xmlDataSetSource.Tables(i).TableName
                    ' ArrayList.Contains matches with Equals, so an excluded name must match the
                    ' table name exactly, including case.
                    If Not aTables2Exclude.Contains(strDataTableName) Then
                        If xmlDataSetDestination.Tables.Contains(strDataTableName) Then
                            ' Columns are compared by count alone. Tables with the same number of
                            ' columns but different column names still count as equal.
                            If xmlDataSetSource.Tables(i).Columns.Count <> xmlDataSetDestination.Tables(strDataTableName).Columns.Count Then
                                bEqualsSchema = False
                                Exit For
                            End If
                        Else
                            bEqualsSchema = False
                            ' The first mismatch ends the loop, so the result reflects only the
                            ' first failing table.
                            Exit For
                        End If
                    End If
                Next

                Return bEqualsSchema
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If Not asciiEncoding Is Nothing Then
                    asciiEncoding = Nothing
                End If
                If Not stmMyStream Is Nothing Then
                    stmMyStream = Nothing
                End If
                If Not stmMyReader Is Nothing Then
                    stmMyReader = Nothing
                End If
                If Not xmlDataSetSource Is Nothing Then
                    xmlDataSetSource = Nothing
                End If
                If Not xmlDataSetDestination Is Nothing Then
                    xmlDataSetDestination = Nothing
                End If

            End Try
        End Function

        ''' <summary>
        ''' Runs the definition-filter check and then the auto-transition config check on the same
        ''' import DataSet. An exception from the first stops the second.
        ''' </summary>
        Private Sub CheckImportData(ByVal oDataSet As DataSet)
            CheckImportDefinitionFilters(oDataSet)
            CheckImportAutoTransitionConfig(oDataSet)
        End Sub

    End Class
End Namespace
