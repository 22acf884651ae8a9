' Checks a stored workflow definition and reports what is wrong with it, reading steps,
' transitions and decisions from the database. OnActivate runs the Boolean checks in a fixed order
' and stops at the first one that fails. ProcessValidationData runs the underscore-prefixed checks
' instead; each adds rows to the error DataSet that InitDataSet creates, and the method returns a
' copy of it. The transition loaders fill the shared StepTransitions list, grouped by target step
' or by source step, and _CheckJoins and _CheckSplit read that list, so the matching loader must
' run before each of them. Localized strings are loaded once in the constructor from the current
' web request and session.
Imports System
Imports System.Text
Imports System.Web
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.DataAccess
Imports System.Runtime.InteropServices
Imports System.Collections

Namespace Workflow.State

    Partial Public Class Validate

#Region "Class level variable"

        ''' <summary>
        ''' Values for the DefinitionType column of the error table.
        ''' </summary>
        Private Const PROCESS_DEFINITION As Integer = 2
        Private Const STATE_DEFINITION As Integer = 1

        ''' <summary>
        ''' Compared case-insensitively with the StepType column in _ProcessSteps and passed to
        ''' IsShape in _CheckJoins; steps of this type are checked by looser rules than other steps.
        ''' </summary>
        Private Const STATE_STEP As String = "STP"

        ''' <summary>
        ''' The error report that all the underscore checks share. InitDataSet replaces it at the
        ''' start of each ProcessValidationData call, and every check appends to its first table.
        ''' </summary>
        Private oErrorDetailsDs As DataSet
        ''' <summary>
        ''' Decision type codes are kept as strings; the literal "3" that _CheckPreviousStatus sends
        ''' as DecisionType has the same value as PREVIOUS_STEP_STATUS_SPLIT.
        ''' </summary>
        Private Const STOREPROCEDURE_SPLIT As String = "0"
        Private Const AND_SPLIT As String = "1"
        Private Const CURRENT_STEP_STATUS_SPLIT As String = "2"
        Private Const PREVIOUS_STEP_STATUS_SPLIT As String = "3"
        Private Const SPLIT_CONDITION_NOT_EQUALas As String = "2"

        ''' <summary>
        ''' Holds either JoinTransitions or SplitTransitions structures, depending on which loader
        ''' ran last, and each loader replaces it with a new list. Its members are read through late
        ''' binding, so reading the list with the wrong layout fails only at run time.
        ''' </summary>
        Private StepTransitions As ArrayList
        ''' <summary>
        ''' Filled in the constructor with the strings for five resource ids, using the language and
        ''' code chosen from the request.
        ''' </summary>
        Private hColStrings As Hashtable
        Private hColDStrings As Hashtable

        ''' <summary>
        ''' Set from oGlobal after CP_SetLocale, together with sCodeId, and then used as the keys
        ''' for loading strings.
        ''' </summary>
        Private sLangId As String = String.Empty
        Private sCodeId As String = String.Empty
        Private oGlobal As New CommonServices.Globalization

        Private asValidatedState As ArrayList

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Construction reads HttpContext.Current, so the class can only be created while a web
        ''' request is being handled. If no context exists, the resulting error comes back wrapped
        ''' in a plain Exception.
        ''' </summary>
        Public Sub New()
            InitializePageContents()
        End Sub

#End Region

#Region "Public methods"

        ''' <summary>
        ''' Returns False at the first check that fails, so the later checks never run for that
        ''' definition. The order below is the order in which problems are found, and it differs
        ''' slightly from ProcessValidationData. Here ValidateUDFConfigure runs for every entity,
        ''' while the Project and Opportunity checks run only for those entities.
        ''' </summary>
        Public Function OnActivate(ByVal sWorkflowStateDefinitionId As String) As Boolean
            Try
                If Not ValidateInitialState(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateMultipleTransition(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateSplits(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateSplitConditions(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateJoins(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateConnections(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidatePreviousStepsStatus(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateAssignmentPreviousStepId(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateStepUDFParticipantAssignment(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateStepUDFParticipantEscalation(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateStepUDFParticipantNotification(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateParticipantID(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateTemplateID(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateSurveyID(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateGlobalWorkGroup(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateWorkGroup(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateCyclic(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateUDFConfigure(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                ' AndAlso means ValidateProjectStates is called only when GetWFEntity returns
                ' "Project", compared without regard to case. For any other entity this step
                ' passes.
                If String.Compare(GetWFEntity(sWorkflowStateDefinitionId), "Project", True) = 0 AndAlso Not ValidateProjectStates(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If String.Compare(GetWFEntity(sWorkflowStateDefinitionId), "Opportunity", True) = 0 AndAlso Not ValidateOpportunityStates(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateSourceProjectConfiguration(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateSourceUDFConfiguration(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                If Not ValidateSourceProjectBasedUDF(sWorkflowStateDefinitionId) Then
                    Return False
                End If
                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Unlike OnActivate, it runs every check without stopping, so the result lists all
        ''' problems found. A DataSet whose table has no rows means nothing was reported.
        ''' </summary>
        Public Function ProcessValidationData(ByVal sWorkflowStateDefinitionId As String) As DataSet
            Dim oStateDefinition As New StateDefinition
            Try
                ' Must come before the checks, because each of them appends to
                ' oErrorDetailsDs.Tables(0). A new DataSet is built here, so rows from an earlier
                ' call are not carried into this one.
                InitDataSet()
                _ValidateInitialState(sWorkflowStateDefinitionId)
                _ValidateMultipleTransition(sWorkflowStateDefinitionId)
                _ValidateSplits(sWorkflowStateDefinitionId)
                _ValidateSplitConditions(sWorkflowStateDefinitionId)
                _ValidateJoins(sWorkflowStateDefinitionId)
                _ValidateConnections(sWorkflowStateDefinitionId)
                _ValidatePreviousStepsStatus(sWorkflowStateDefinitionId)
                _ValidateAssignmentPreviousStepId(sWorkflowStateDefinitionId)
                _ValidateStepUDFParticipantAssignment(sWorkflowStateDefinitionId)
                _ValidateStepUDFParticipantEscalation(sWorkflowStateDefinitionId)
                _ValidateStepUDFParticipantNotification(sWorkflowStateDefinitionId)
                _ValidateParticipantID(sWorkflowStateDefinitionId)
                _ValidateTemplateID(sWorkflowStateDefinitionId)
                _ValidateSurveyID(sWorkflowStateDefinitionId)
                _ValidateGlobalWorkGroup(sWorkflowStateDefinitionId)
                _ValidateWorkGroup(sWorkflowStateDefinitionId)
                _ValidateCyclic(sWorkflowStateDefinitionId)
                _ValidateSourceProjectConfiguration(sWorkflowStateDefinitionId)
                _ValidateSourceUDFConfiguration(sWorkflowStateDefinitionId)
                _ValidateSourceProjectBasedUDF(sWorkflowStateDefinitionId)
                ' The entity-specific checks run after the common ones, so their rows come last in
                ' the result. UDF configuration is checked only for "request" workflows.
                If String.Compare(GetWFEntity(sWorkflowStateDefinitionId), "Project", True) = 0 Then
                    _ValidateProjectStates(sWorkflowStateDefinitionId)
                End If
                If String.Compare(GetWFEntity(sWorkflowStateDefinitionId), "Opportunity", True) = 0 Then
                    _ValidateOpportunityStates(sWorkflowStateDefinitionId)
                End If
                If String.Compare(GetWFEntity(sWorkflowStateDefinitionId), "request", True) = 0 Then
                    _ValidateUDFConfigure(sWorkflowStateDefinitionId)
                End If
                ' Returns a copy so that later work on the field does not change a result the
                ' caller already holds.
                Return oErrorDetailsDs.Copy()
            Catch ex As Exception
                Throw ex
            Finally
            End Try
        End Function

        Public Sub ValidateImportData(ByVal thisDataSet As DataSet)
            Try
                CheckImportData(thisDataSet)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Returns whatever Compare2DataSetSchema decides. The exclusion list is passed through
        ''' unchanged.
        ''' </summary>
        Public Function ValidateDataSetSchema(ByVal SourceDataSet As DataSet, ByVal DestinationDataSet As DataSet, ByVal ExcludeTablesFromSource As ArrayList) As Boolean
            Try
                Return Compare2DataSetSchema(SourceDataSet, DestinationDataSet, ExcludeTablesFromSource)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function VaidateStatesExistance(ByVal thisDataSet As DataSet) As Boolean
            Try
                Return CheckStatesExistsance(thisDataSet)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetNonExistanceStates(ByVal strImportID As String) As DataSet
            Try
                Return FindNonExistsanceStates(strImportID)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetWFImportXMLData(ByVal strImportID As String) As DataSet
            Try
                Return LoadWorkflowImportedXMLData(strImportID)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetWFImportXMLSchema(ByVal strImportID As String) As DataSet
            Try
                Return LoadWorkflowImportedXMLSchema(strImportID)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function ConvertXML2DataSet(ByVal strXML As String) As DataSet
            Try
                Return MoveXMLintoDataset(strXML)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Throws ArgumentException when no token is given, before any status lookup takes place.
        ''' Beyond that null check, the token is not used in the code shown here.
        ''' </summary>
        Public Function WFValidateDeletion(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strStatusID As String) As Boolean
            If oToken Is Nothing Then
                Throw New ArgumentException()
            End If
            Try
                Return CheckAbleToRemoveStatus(strEntity, strStatusID)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

#Region "Construction and initialization"

        ''' <summary>
        ''' CodeId and LangId are read only after CP_SetLocale has applied the browser's
        ''' Accept-Language header. The five strings are then loaded for that language and for the
        ''' current session.
        ''' </summary>
        Private Sub InitializePageContents()
            Try
                Dim oRequest As HttpRequest = HttpContext.Current.Request
                With oGlobal
                    .CP_SetLocale(oRequest.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
                    sCodeId = .CodeId
                    sLangId = .LangId
                End With
                hColStrings = oGlobal.GetStrings(sLangId, sCodeId, HttpContext.Current.Session, New String() {"42339", "42353", "42489", "42490", "42491"})
            Catch ex As Exception
                ' Callers receive a plain Exception carrying the original message and inner
                ' exception, but not the original exception type. The same wrapping is used
                ' throughout the private methods.
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the error table with four columns: DefinitionType (Int32, STATE_DEFINITION 1 or
        ''' PROCESS_DEFINITION 2), DefinitionId (Guid), Definition (a display name) and Details (the
        ''' message). The table has no name, so all code reaches it as Tables(0).
        ''' </summary>
        Private Sub InitDataSet()
            Dim oColumn As New DataColumn
            Dim oTable As New DataTable
            Try
                oErrorDetailsDs = New DataSet
                oColumn.DataType = Type.GetType("System.Int32")
                oColumn.ColumnName = "DefinitionType"
                oTable.Columns.Add(oColumn)
                ' A new DataColumn is needed for each column, because a column object can belong
                ' to only one table.
                oColumn = New DataColumn
                oColumn.DataType = Type.GetType("System.Guid")
                oColumn.ColumnName = "DefinitionId"
                oTable.Columns.Add(oColumn)
                oColumn = New DataColumn
                oColumn.DataType = Type.GetType("System.String")
                oColumn.ColumnName = "Definition"
                oTable.Columns.Add(oColumn)
                oColumn = New DataColumn
                oColumn.DataType = Type.GetType("System.String")
                oColumn.ColumnName = "Details"
                oTable.Columns.Add(oColumn)
                oErrorDetailsDs.Tables.Add(oTable)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oColumn Is Nothing Then
                    oColumn.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Appends one error row to the first table of the given DataSet. The id string is turned
        ''' into a Guid through Utility.GetGUID to match the column type. For example, _CheckJoins
        ''' passes the process name, the localized message, 2 and the process id.
        ''' </summary>
        Private Sub AddToDataSet(ByVal oDataSet As DataSet, ByVal sDefinition As String, ByVal sDetails As String, ByVal iDefinitionType As Integer, ByVal sDefinitionId As String)
            Try
                Dim oRow As DataRow = oDataSet.Tables(0).NewRow()
                oRow("DefinitionType") = iDefinitionType
                oRow("DefinitionId") = CommonServices.Utility.GetGUID(sDefinitionId)
                oRow("Definition") = sDefinition
                oRow("Details") = sDetails
                oDataSet.Tables(0).Rows.Add(oRow)
                ' Accepts changes after each row, so the rows returned to callers are in the
                ' Unchanged state rather than Added.
                oDataSet.AcceptChanges()
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

#End Region

#Region "Validation"

        ''' <summary>
        ''' Builds one JoinTransitions entry for each target step, listing the distinct source steps
        ''' that lead into it, for non-deleted transitions of this process. The grouping depends on
        ''' the ORDER BY ToStepId, FromStepId, which keeps the rows for one target together. For
        ''' example, rows (B,A),(B,C),(B,C),(D,A) give B:[A,C] and D:[A].
        ''' </summary>
        Private Sub PopulateJoinTransitionStruct(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As New DBAccess
            Dim alParams As New ArrayList
            Dim oReader As IDataReader = Nothing
            Dim sbSql As New StringBuilder
            Dim stTransition As JoinTransitions
            Dim sPrevToStepId As String = String.Empty
            Dim sPrevPair As String = String.Empty
            Try
                StepTransitions = New ArrayList
                stTransition.ToStepId = String.Empty
                stTransition.FromStepId = New ArrayList
                sbSql.Append("SELECT ToStepId, FromStepId FROM WorkflowProcessStepTransition  WITH (NOLOCK) Where Deleted=0 and FromStepId IN (")
                sbSql.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and Deleted=0)  order by ToStepId, FromStepId")
                ' The single ? placeholder in the query is filled by this one parameter, whose
                ' value is the process id as a Guid.
                alParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                oReader = oDBAccess.ExecuteReader(sbSql.ToString(), alParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                Do While oReader.Read()
                    ' The step ids are compared as strings without regard to case. A change in
                    ' ToStepId closes the current group and starts a new one.
                    If String.Compare(sPrevToStepId, oReader.GetValue(0).ToString(), True) <> 0 Then
                        ' The very first row meets an empty ToStepId, so no empty entry is added.
                        ' Each later change of target adds the group that has just ended.
                        If stTransition.ToStepId.Length > 0 Then
                            StepTransitions.Add(stTransition)
                        End If
                        ' A new list is assigned before the next group is filled. The structure
                        ' already added to the ArrayList is a boxed copy that still points at the
                        ' old list, so without this line every group would share one list.
                        stTransition.FromStepId = New ArrayList
                        sPrevToStepId = oReader.GetValue(0).ToString()
                        ' Drops a pair equal to the one just read. Because of the sort order,
                        ' duplicate pairs are always adjacent, so this removes every duplicate.
                        If String.Compare(sPrevPair, oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString(), True) <> 0 Then
                            stTransition.ToStepId = oReader.GetValue(0).ToString()
                            stTransition.FromStepId.Add(oReader.GetValue(1).ToString())
                            sPrevPair = oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString()
                        End If
                    ElseIf String.Compare(sPrevPair, oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString(), True) <> 0 Then
                        stTransition.FromStepId.Add(oReader.GetValue(1).ToString())
                        sPrevPair = oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString()
                    End If
                Loop
                ' The last group is added after the loop ends. If the query returns no rows,
                ' StepTransitions stays empty.
                If stTransition.ToStepId.Length > 0 Then
                    StepTransitions.Add(stTransition)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader was opened with CloseConnection, so closing it also closes its
                ' connection. ReleaseObjects then frees the DBAccess resources.
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Mirrors PopulateJoinTransitionStruct but groups by source step, giving one
        ''' SplitTransitions entry for each step with the distinct steps it leads to. For example,
        ''' rows (A,B),(A,C),(D,B) give A:[B,C] and D:[B]. The same rules about sort order, new
        ''' lists and adding the last group apply here.
        ''' </summary>
        Private Sub PopulateTransitionStruct(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As New DBAccess
            Dim alParams As New ArrayList
            Dim oReader As IDataReader = Nothing
            Dim sbSql As New StringBuilder
            Dim stTransition As SplitTransitions
            Dim sPrevFromStepId As String = String.Empty
            Dim sPrevPair As String = String.Empty
            Try
                StepTransitions = New ArrayList
                stTransition.FromStepId = String.Empty
                stTransition.ToStepId = New ArrayList
                sbSql.Append("SELECT FromStepId, ToStepId FROM WorkflowProcessStepTransition  WITH (NOLOCK) Where Deleted=0 and FromStepId IN (")
                sbSql.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and Deleted=0)  order by FromStepId, ToStepId")
                alParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                oReader = oDBAccess.ExecuteReader(sbSql.ToString(), alParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                Do While oReader.Read()
                    If String.Compare(sPrevFromStepId, oReader.GetValue(0).ToString(), True) <> 0 Then
                        If stTransition.FromStepId.Length > 0 Then
                            StepTransitions.Add(stTransition)
                        End If
                        ' As in the join loader, a new list keeps each added boxed copy tied to
                        ' its own targets.
                        stTransition.ToStepId = New ArrayList
                        sPrevFromStepId = oReader.GetValue(0).ToString()
                        If String.Compare(sPrevPair, oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString(), True) <> 0 Then
                            sPrevPair = oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString()
                            stTransition.FromStepId = oReader.GetValue(0).ToString()
                            stTransition.ToStepId.Add(oReader.GetValue(1).ToString())
                        End If
                    ElseIf String.Compare(sPrevPair, oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString(), True) <> 0 Then
                        sPrevPair = oReader.GetValue(0).ToString() & oReader.GetValue(1).ToString()
                        stTransition.ToStepId.Add(oReader.GetValue(1).ToString())
                    End If
                Loop
                If stTransition.FromStepId.Length > 0 Then
                    StepTransitions.Add(stTransition)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reads StepTransitions in the join layout, so PopulateJoinTransitionStruct must run
        ''' first. Every target step that IsShape does not match as STATE_STEP, and that has more
        ''' than one incoming source, must have a non-deleted WorkflowProcessJoinDecision row. Each
        ''' step without one adds one row built from message 42341 and the step name, recorded
        ''' against the process definition. For example, a step C reached from A and B with no join
        ''' decision adds one row.
        ''' </summary>
        Private Sub _CheckJoins(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As New DBAccess
            Dim alParams As ArrayList = Nothing
            Dim sbSql As New StringBuilder
            Dim i As Integer
            Dim sDetails As String = String.Empty
            Try
                sbSql.Append("SELECT 1 FROM WorkflowProcessJoinDecision  WITH (NOLOCK) WHERE ProcessStepId=? and Deleted=0")
                For i = 0 To StepTransitions.Count - 1
                    If Not IsShape(STATE_STEP, StepTransitions(i).ToStepId) AndAlso StepTransitions(i).FromStepId.Count > 1 Then
                        alParams = New ArrayList
                        alParams.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, CommonServices.Utility.GetGUID(StepTransitions(i).ToStepId)))
                        ' A Nothing result from ExecuteScalar is taken to mean that no join
                        ' decision row exists for the step.
                        If oDBAccess.ExecuteScalar(sbSql.ToString(), alParams, CommandType.Text, 0) Is Nothing Then
                            sDetails = GetDStrings("42341", GetProcessStepName(StepTransitions(i).ToStepId), "", "")
                            AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), sDetails, PROCESS_DEFINITION, sProcessDefinitionId)
                        End If
                    End If
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reads StepTransitions in the split layout, so PopulateTransitionStruct must run first.
        ''' For every source step with more than one target, each outgoing edge needs its own
        ''' WorkflowProcessSplitDecision row. For example, A→B and A→C with a decision only for B
        ''' adds one row for A/C, using message 42340. Steps with a single target are not checked.
        ''' </summary>
        Private Sub _CheckSplit(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As New DBAccess
            Dim alParams As ArrayList = Nothing
            Dim sbSql As New StringBuilder
            Dim i, j As Integer
            Dim sDetails As String = String.Empty
            Try
                sbSql.Append("SELECT 1 FROM WorkflowProcessSplitDecision  WITH (NOLOCK) WHERE ProcessStepId=? and NextStepId=? and Deleted=0")
                For i = 0 To StepTransitions.Count - 1
                    If StepTransitions(i).ToStepId.Count > 1 Then
                        For j = 0 To StepTransitions(i).ToStepId.Count - 1
                            ' A new parameter list is built for each query, since the source and
                            ' target values change with every edge.
                            alParams = New ArrayList
                            alParams.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, CommonServices.Utility.GetGUID(StepTransitions(i).FromStepId)))
                            alParams.Add(New CPDBParameter("@NextStepId", DbType.Guid, CommonServices.Utility.GetGUID(StepTransitions(i).ToStepId(j))))
                            If oDBAccess.ExecuteScalar(sbSql.ToString(), alParams, CommandType.Text, 0) Is Nothing Then
                                sDetails = GetDStrings("42340", GetProcessStepName(StepTransitions(i).FromStepId), GetProcessStepName(StepTransitions(i).ToStepId(j)), "")
                                AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), sDetails, PROCESS_DEFINITION, sProcessDefinitionId)
                            End If
                        Next
                    End If
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reports steps that are not properly connected, using message 42354. A step whose
        ''' StepType is STATE_STEP is reported only when both of its connection counts from
        ''' GetNumberOfConnections are zero. Any other step is reported when either count is zero.
        ''' For example, a non-STP step with two FromStepId connections and no ToStepId connection
        ''' is reported, but an STP step with the same counts is not.
        ''' </summary>
        Private Sub _ProcessSteps(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As New DBAccess
            Dim alParams As New ArrayList
            Dim sbSql As New StringBuilder
            Dim oReader As IDataReader = Nothing
            Dim sDetails As String = String.Empty
            Try
                sbSql.Append("SELECT ProcessStepId, StepType FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and Deleted=0")
                alParams.Add(New CPDBParameter("@WFProcessId", DbType.Guid, CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                oReader = oDBAccess.ExecuteReader(sbSql.ToString(), alParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                Do While oReader.Read()
                    If String.Compare(oReader.GetString(1), STATE_STEP, True) = 0 Then
                        ' VB's non-short-circuit And and Or evaluate both GetNumberOfConnections
                        ' calls every time, even when the first call already decides the result.
                        If GetNumberOfConnections(oReader.GetValue(0).ToString(), StepConnections.FromStepId) = 0 And GetNumberOfConnections(oReader.GetValue(0).ToString(), StepConnections.ToStepId) = 0 Then
                            sDetails = GetDStrings("42354", GetProcessStepName(oReader.GetValue(0).ToString()), "", "")
                            AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), sDetails, PROCESS_DEFINITION, sProcessDefinitionId)
                        End If
                    ElseIf GetNumberOfConnections(oReader.GetValue(0).ToString(), StepConnections.FromStepId) = 0 Or GetNumberOfConnections(oReader.GetValue(0).ToString(), StepConnections.ToStepId) = 0 Then
                        sDetails = GetDStrings("42354", GetProcessStepName(oReader.GetValue(0).ToString()), "", "")
                        AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), sDetails, PROCESS_DEFINITION, sProcessDefinitionId)
                    End If
                Loop
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Finds steps of this process that have a split decision of type "3". Each such step is
        ''' reported with message 42355 when IsMultipleTransitions holds for it, or otherwise when
        ''' IsPreviousStepRequireStatus is false. The query has no DISTINCT, so a step with several
        ''' type-3 decision rows is tested, and can be reported, once for each row.
        ''' </summary>
        Private Sub _CheckPreviousStatus(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As New DBAccess
            Dim alParams As New ArrayList
            Dim sbSql As New StringBuilder
            Dim oReader As IDataReader = Nothing
            Dim sDetails As String = String.Empty
            Try
                sbSql.Append("SELECT ProcessStepId FROM WorkflowProcessSplitDecision  WITH (NOLOCK) WHERE Deleted=0 and DecisionType=? and ProcessStepId in (")
                sbSql.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and Deleted=0)")
                alParams.Add(New CPDBParameter("@DecisionType", DbType.String, "3"))
                alParams.Add(New CPDBParameter("@WFProcessId", DbType.Guid, CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                oReader = oDBAccess.ExecuteReader(sbSql.ToString(), alParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                Do While oReader.Read()
                    ' Both branches add the same message; the ElseIf only keeps the second test
                    ' from running when the first already matched.
                    If IsMultipleTransitions(oReader.GetValue(0).ToString()) Then
                        sDetails = GetDStrings("42355", GetProcessStepName(oReader.GetValue(0).ToString()), "", "")
                        AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), sDetails, PROCESS_DEFINITION, sProcessDefinitionId)
                    ElseIf Not IsPreviousStepRequireStatus(oReader.GetValue(0).ToString()) Then
                        sDetails = GetDStrings("42355", GetProcessStepName(oReader.GetValue(0).ToString()), "", "")
                        AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), sDetails, PROCESS_DEFINITION, sProcessDefinitionId)
                    End If
                Loop
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

#End Region

    End Class

End Namespace
