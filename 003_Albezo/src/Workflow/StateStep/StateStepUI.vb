' Reads and writes workflow process steps of type 'STP' and answers questions about them for a
' process definition. The step being worked on lives in the public structStateStep and the list
' settings in structDropDownList. Callers fill structStateStep first, then call a public member,
' which forwards to a private WF or Helper routine that builds SQL, binds GUID and string
' parameters, and runs it through DataAccess.DBAccess. Reads return a scalar, or several codes or
' transition ids joined with '|'. Create uses the caller's DBAccess and leaves the commit to the
' caller, while delete runs five statements in one transaction and commits them itself.
Imports System.Text
Imports Albezo.CommonServices

Namespace Workflow.StateStep
    ''' <summary>
    ''' No connection is kept between calls; each routine except create opens its own DBAccess, so
    ''' the two public structure fields are the only state shared across calls.
    ''' </summary>
    Public Class StateStepUI
        ''' <summary>
        ''' Both structures start with empty strings rather than Nothing, which WFGetStateStep
        ''' relies on when it reads ProcessStepId.Length.
        ''' </summary>
        Public Sub New()
            ResetDropDownList()
            ResetStateStep()
        End Sub
        ''' <summary>
        ''' Query settings read only by GetList; callers set Query and the parameter fields before
        ''' reading that property.
        ''' </summary>
        Public structDropDownList As CommonUIComponents.DropDownList
        ''' <summary>
        ''' The current step: ProcessStepId, WFProcessId, Name, Code and ResourceId feed the create,
        ''' update, delete and helper routines, and WFGetStateStep writes Name, Code, WFProcessId
        ''' and StateDefinitionID back into it.
        ''' </summary>
        Public structStateStep As StateStep

        ''' <summary>
        ''' A new CommonUIComponents is built on each read and given the current drop-down settings,
        ''' so the list reflects whatever was in structDropDownList just before the read.
        ''' </summary>
        Public ReadOnly Property GetList() As ICollection
            Get
                Return New CommonUIComponents().GetComboBoxList(structDropDownList)
            End Get
        End Property
        ''' <summary>
        ''' Queries the database on every read; structStateStep.ProcessStepId must be set first.
        ''' </summary>
        Public ReadOnly Property GetConnectedTransitions() As String
            Get
                Return GetConnectedTransitionsHelper()
            End Get
        End Property
        ''' <summary>
        ''' A property with a parameter: given a step id, that step's code is left out of the list,
        ''' so a caller can compare a code against the other steps only.
        ''' </summary>
        Public ReadOnly Property GetAllState(Optional ByVal str As String = "") As String
            Get
                Return GetAllStateHelper(str)
            End Get
        End Property
        ''' <summary>
        ''' This and the public members below forward to the matching private routine and rethrow
        ''' any exception it raises.
        ''' </summary>
        Public Function GetFromStep(ByVal sProcessId As String) As String
            Try
                Return WFGetFromStep(sProcessId)
            Catch s As Exception
                Throw s
            End Try
        End Function
        Public Function IsFirstStep(ByVal sProcessStepId As String) As Boolean
            Try
                Return WFIsFirstStep(sProcessStepId)
            Catch s As Exception
                Throw s
            End Try
        End Function
        Public Function IsEndStep(ByVal sProcessId As String, ByVal sProcessStepId As String) As Boolean
            Try
                Return WFIsEndStep(sProcessId, sProcessStepId)
            Catch s As Exception
                Throw s
            End Try
        End Function
        ''' <summary>
        ''' sCode is bound as a string and compared with the Code column of the process's steps.
        ''' </summary>
        Public Function GetNumberOfStates(ByVal sProcessDefinitionId As String, ByVal sCode As String) As Integer
            Try
                Return WFGetNumberOfStates(sProcessDefinitionId, sCode)
            Catch s As Exception
                Throw s
            End Try
        End Function
        ''' <summary>
        ''' Despite its name, returns the start and end state codes together in the form
        ''' 'start|end'.
        ''' </summary>
        Public Function GetStateEndStates(ByVal sProcessDefinitionId As String) As String
            Try
                Return WFGetStartEndStates(sProcessDefinitionId)
            Catch s As Exception
                Throw s
            End Try
        End Function
        ''' <summary>
        ''' Takes the caller's DBAccess so the insert runs in the caller's transaction; nothing in
        ''' this class commits it.
        ''' </summary>
        Public Sub CreateStateStep(oDbAccess As DataAccess.DBAccess)
            Try
                WFCreateStateStep(oDbAccess)
            Catch s As Exception
                Throw s
            End Try
        End Sub
        ''' <summary>
        ''' Loads the step named by structStateStep.ProcessStepId into the same structure.
        ''' </summary>
        Public Sub GetStateStep()
            Try
                WFGetStateStep()
            Catch s As Exception
                Throw s
            End Try
        End Sub

        ''' <summary>
        ''' Writes the Name and Code held in structStateStep back to the row of its ProcessStepId.
        ''' </summary>
        Public Sub UpdateStateStep()
            Try
                WFUpdateStateStep()
            Catch s As Exception
                Throw s
            End Try
        End Sub
        ''' <summary>
        ''' Returns True when every statement succeeded; a failure surfaces as an exception, not as
        ''' False.
        ''' </summary>
        Public Function DeleteStateStep() As Boolean
            Try
                Return (WFDeleteStateStep())
            Catch s As Exception
                Throw s
            End Try
        End Function
        ''' <summary>
        ''' Clears every drop-down setting; DbType.AnsiString is the starting parameter type and
        ''' Count starts at 0.
        ''' </summary>
        Private Sub ResetDropDownList()
            With structDropDownList
                .Query = String.Empty
                .Parameter = String.Empty
                .ParameterValue = String.Empty
                .ParameterDataType = DbType.AnsiString
                .FirstElement = String.Empty
                .DataTextField = String.Empty
                .DataValueField = String.Empty
                .IsParameterList = False
                .Count = 0
            End With
        End Sub
        ''' <summary>
        ''' StateDefinitionID is not reset here and stays Nothing until WFGetStateStep assigns it.
        ''' </summary>
        Private Sub ResetStateStep()
            With structStateStep
                .ProcessStepId = String.Empty
                .WFProcessId = String.Empty
                .Name = String.Empty
                .Code = String.Empty
                .ResourceId = String.Empty
            End With
        End Sub
        ''' <summary>
        ''' Inserts a new step row with StepType 'STP', FirstStep 0, Deleted 0 and CreatedOn from
        ''' the database server clock; ResourceId is recorded as CreatedBy.
        ''' </summary>
        Private Sub WFCreateStateStep(oDbAccess As DataAccess.DBAccess)
            Dim sQuery As String = String.Empty
            Dim arrParameter2 As New ArrayList

            Try
                sQuery = "INSERT INTO WorkflowProcessStep (ProcessStepId , WFProcessId,Name,code,StepType,CreatedBy,CreatedOn,firststep,deleted ) VALUES (?,?,?,?,'STP',?,getdate(),0,0)"

                With structStateStep
                    ' Parameters are added in the same order as the ? markers in the INSERT, so
                    ' reordering either side would put values into the wrong columns.
                    arrParameter2.Add(New DataAccess.CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(.ProcessStepId)))
                    arrParameter2.Add(New DataAccess.CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(.WFProcessId)))
                    arrParameter2.Add(New DataAccess.CPDBParameter("@Name", DbType.String, .Name))
                    arrParameter2.Add(New DataAccess.CPDBParameter("@code", DbType.String, .Code))
                    arrParameter2.Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))

                End With
                ' No CommitTran follows; the caller that owns oDbAccess decides when the insert
                ' becomes permanent.
                oDbAccess.ExecuteWithTran(sQuery, arrParameter2, CommandType.Text, 0)


            Catch s As Exception
                ' Wraps the failure with the same message and keeps the original exception as the
                ' inner one.
                Throw New System.Exception(s.Message, s)
            Finally

            End Try
        End Sub
        Private Sub WFGetStateStep()
            Dim sQuery As New StringBuilder(400)
            Dim arrParameter As New ArrayList

            ' Length is converted to Boolean, so any non-empty id runs the lookup and an empty id
            ' leaves the structure untouched.
            If structStateStep.ProcessStepId.Length Then
                Try

                    sQuery.Append(" SELECT	wps.Name ")
                    sQuery.Append(" 		, wps.Code  ")
                    sQuery.Append(" 		, wps.WFProcessId ")
                    sQuery.Append(" 		, wpd.WorkflowStateDefinitionId ")
                    sQuery.Append(" From	WorkflowProcessStep wps WITH (NOLOCK) ")
                    ' The join to WorkflowProcessDefinition supplies the state definition id, so a
                    ' step whose process definition row is absent yields no row.
                    sQuery.Append(" 		INNER JOIN WorkflowProcessDefinition wpd WITH (NOLOCK) ON wps.WFProcessId = wpd.WorkflowProcessDefinitionId ")
                    sQuery.Append(" WHERE	wps.Deleted = 0x0 ")
                    sQuery.Append(" 		AND ProcessStepId = @ProcessStepId ")
                    Using oDbAccess As New DataAccess.DBAccess
                        arrParameter.Add(New DataAccess.CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                        ' CloseConnection ties the connection to the reader, so disposing the
                        ' reader at the end of the Using also closes the connection.
                        Using oDR1 As IDataReader = oDbAccess.ExecuteReader(sQuery.ToString(), arrParameter, CommandType.Text, CommandBehavior.CloseConnection, 0)
                            arrParameter.Clear()

                            ' Only the first row is read; when no undeleted step matches, the
                            ' structure keeps its previous values.
                            If oDR1.Read Then

                                structStateStep.Name = oDR1.GetString(0).ToString()
                                structStateStep.Code = oDR1.GetString(1).ToString()
                                ' GUID columns are stored back as strings to match the String
                                ' fields of StateStep.
                                structStateStep.WFProcessId = oDR1.GetGuid(2).ToString()
                                structStateStep.StateDefinitionID = oDR1.GetGuid(3).ToString

                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    Throw New Exception(ex.Message, ex.InnerException)
                Finally
                End Try
            End If
        End Sub
        Private Sub WFUpdateStateStep()
            Dim sQuery As String = String.Empty
            Dim objDBAccess As DataAccess.DBAccess = Nothing
            Dim arrParameter As New ArrayList

            Try
                objDBAccess = New DataAccess.DBAccess
                ' Only Name, Code, UpdatedBy and UpdatedOn change; ProcessStepId selects the row
                ' and ResourceId becomes UpdatedBy.
                sQuery = "update WorkflowProcessStep  set Name=?,code =?,updatedby=?,updatedon=getdate() where ProcessStepId =?  "
                With structStateStep
                    arrParameter.Add(New DataAccess.CPDBParameter("@Name", DbType.String, .Name))
                    arrParameter.Add(New DataAccess.CPDBParameter("@code", DbType.String, .Code))
                    arrParameter.Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(.ResourceId)))
                    arrParameter.Add(New DataAccess.CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(.ProcessStepId)))
                    objDBAccess.ExecuteNonQuery(sQuery, arrParameter, CommandType.Text, 0)
                    arrParameter.Clear()
                End With
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Releasing in Finally frees the DBAccess whether the statement succeeded or
                ' threw; the later routines follow the same pattern.
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub
        Private Function WFGetFromStep(ByVal sProcessId As String) As String
            Dim strQuery As New StringBuilder, objFromStep As Object = Nothing
            Dim objDBAccess As DataAccess.DBAccess = Nothing
            Dim arrParam As New ArrayList, sFromStateId As String = String.Empty
            Try
                objDBAccess = New DataAccess.DBAccess
                'Get the code of the from state in the 
                'workflowstatestep table & count the steps in WorkflowProcessStep
                'by checking its procesdefId & Code & Deleted status
                'If more than one step has that code an empty string is returned,
                'else the code 
                strQuery.Append("DECLARE @Count AS INT ")
                strQuery.Append("DECLARE @Code AS varchar(38) ")
                strQuery.Append("DECLARE @ProcessDefinitionId as UNIQUEIDENTIFIER ")
                ' Only this ? marker takes a value, from the single parameter added below; the
                ' rest of the batch works through the local variable.
                strQuery.Append("SET @ProcessDefinitionId=? ")
                ' Nested single-value subqueries: each may yield at most one row, so the
                ' definition's TransitionId must lead to one transition and its FromStateId to one
                ' state step.
                strQuery.Append("SELECT @Code=Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId=( ")
                strQuery.Append("SELECT FromStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=( ")
                strQuery.Append("SELECT TransitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) ")
                strQuery.Append("WHERE WorkflowProcessDefinitionId=@ProcessDefinitionId)) ")
                ' Counts undeleted steps of this definition that carry the from-state code; if two
                ' such steps share code 'A', @COUNT is 2 and the batch returns an empty string,
                ' while with one or none it returns 'A'.
                strQuery.Append("SELECT @COUNT=COUNT(1) FROM WorkflowProcessStep  WITH (NOLOCK) ")
                strQuery.Append("WHERE WFProcessId=@ProcessDefinitionId ")
                strQuery.Append("and Code=@Code AND Deleted=0x0 ")
                strQuery.Append("IF @COUNT>1 ")
                strQuery.Append("SELECT '' ")
                strQuery.Append("ELSE ")
                strQuery.Append("SELECT @Code")

                arrParam.Add(New DataAccess.CPDBParameter("@ProcessId", DbType.Guid, Utility.GetGUID(sProcessId)))

                objFromStep = objDBAccess.ExecuteScalar(strQuery.ToString, arrParam, CommandType.Text, 0)
                arrParam.Clear()

                ' Nothing leaves the empty default; a database null converts to an empty string
                ' through ToString.
                If objFromStep IsNot Nothing Then
                    sFromStateId = objFromStep.ToString
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return sFromStateId
        End Function

        Private Function WFIsEndStep(ByVal sProcessId As String, ByVal sProcessStepId As String) As Boolean

            Dim strQuery As New StringBuilder, objEndStep As Object
            Dim objDBAccess As New DataAccess.DBAccess, arrparam As New ArrayList
            Dim bIsEndStep As Boolean = False

            Try

                'Doesnot allow the code to delete a state if the state is the 
                'end step.select the endstepid by checking its processdefId
                strQuery.Append("SELECT 1 FROM WorkflowStateStep WHERE StateStepId=( ")
                strQuery.Append("SELECT ToStateId FROM WorkflowStateTransition WHERE TransitionId=( ")
                strQuery.Append("SELECT TransitionId FROM WorkflowProcessDefinition ")
                strQuery.Append("WHERE WorkflowProcessDefinitionId=?)) ")
                ' Returns 1 only when the end state of the definition's transition has the same
                ' code as the given step; with no match the query yields no row.
                strQuery.Append("AND Code=(SELECT CODE FROM WorkflowProcessStep WHERE ProcessStepId=?) ")

                ' Parameters follow the order of the two ? markers: definition id first, then step
                ' id.
                arrparam.Add(New DataAccess.CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Utility.GetGUID(sProcessId)))
                arrparam.Add(New DataAccess.CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(sProcessStepId)))

                objEndStep = objDBAccess.ExecuteScalar(strQuery.ToString, arrparam, CommandType.Text, 0)
                arrparam.Clear()

                ' With no row the scalar is Nothing and the result stays False; a row's value 1
                ' converts to True.
                If objEndStep IsNot Nothing Then
                    bIsEndStep = CBool(objEndStep)
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return bIsEndStep

        End Function

        Private Function WFIsFirstStep(ByVal sProcessStepId As String) As Boolean
            Dim sQuery As String = String.Empty, objFirstStep As Object
            Dim objDBAccess As DataAccess.DBAccess = Nothing, arrParams As New ArrayList
            Dim bIsFirstStep As Boolean = False

            Try
                objDBAccess = New DataAccess.DBAccess
                'check whether state is the firststep or not
                sQuery = "SELECT FirstStep FROM WorkflowProcessStep  WITH (NOLOCK) WHERE ProcessStepId=? "
                arrParams.Add(New DataAccess.CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(sProcessStepId)))
                objFirstStep = objDBAccess.ExecuteScalar(sQuery, arrParams, CommandType.Text, 0)
                arrParams.Clear()

                ' FirstStep is read as a bit column; a step id with no row leaves the result
                ' False.
                If objFirstStep IsNot Nothing Then
                    bIsFirstStep = CBool(objFirstStep)
                End If


            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return bIsFirstStep

        End Function

        Private Function WFGetNumberOfStates(ByVal sProcessDefinitionId As String, ByVal sStateCode As String) As Integer
            Dim strQuery As New StringBuilder, objNoOfStates As Object
            Dim objDBAccess As DataAccess.DBAccess = Nothing, arrparam As New ArrayList
            ' Starts at 1, so a Nothing scalar reports one state rather than zero.
            Dim iNumOfStates As Integer = 1

            Try
                objDBAccess = New DataAccess.DBAccess

                ' Checks for the Number of states in the process definition
                strQuery.Append("SELECT Count(1) FROM WorkflowProcessStep  WITH (NOLOCK) ")
                ' Counts undeleted, non-first steps with the code; for example, two such steps
                ' coded 'REV' plus a first step coded 'REV' give 2.
                strQuery.Append("WHERE WFProcessId=? AND Code=? AND Deleted = 0x0 AND FirstStep=0x0")

                arrparam.Add(New DataAccess.CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(sProcessDefinitionId)))
                arrparam.Add(New DataAccess.CPDBParameter("@Code", DbType.String, sStateCode))
                objNoOfStates = objDBAccess.ExecuteScalar(strQuery.ToString, arrparam, CommandType.Text, 0)
                arrparam.Clear()

                If objNoOfStates IsNot Nothing Then
                    iNumOfStates = CType(objNoOfStates, Integer)
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return iNumOfStates
        End Function

        Private Function WFGetStartEndStates(ByVal sProcessDefinitionId As String) As String
            Dim strQuery As New StringBuilder, objStateCode As Object
            Dim sStartStateCode As String = String.Empty, sEndStateCode As String = String.Empty
            Dim objDBAccess As DataAccess.DBAccess = Nothing, arrParams As New ArrayList

            Try
                objDBAccess = New DataAccess.DBAccess

                'Retrive the start state for the staticprocess
                strQuery.Append("SELECT Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId in (")
                strQuery.Append("SELECT FromStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId in (")
                ' IN lets several rows match, but ExecuteScalar keeps the first column of the
                ' first row, so one code is returned even when several states match.
                strQuery.Append("SELECT TransitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowProcessDefinitionId=?))")

                arrParams.Add(New DataAccess.CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Utility.GetGUID(sProcessDefinitionId)))

                objStateCode = objDBAccess.ExecuteScalar(strQuery.ToString, arrParams, CommandType.Text, 0)
                arrParams.Clear()

                If objStateCode IsNot Nothing Then
                    sStartStateCode = objStateCode.ToString
                End If

                ' Replacing the whole content with an empty string clears the builder, so the
                ' end-state query is not appended to the start-state query.
                strQuery.Replace(strQuery.ToString, String.Empty)

                'Get the end state for the StaticProcess
                strQuery.Append("SELECT Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId in (")
                strQuery.Append("SELECT ToStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId in (")
                strQuery.Append("SELECT TransitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowProcessDefinitionId=?))")

                ' The parameter list was cleared above, so the definition id is added again for
                ' this query's ? marker.
                arrParams.Add(New DataAccess.CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Utility.GetGUID(sProcessDefinitionId)))

                objStateCode = objDBAccess.ExecuteScalar(strQuery.ToString, arrParams, CommandType.Text, 0)
                arrParams.Clear()

                If objStateCode IsNot Nothing Then
                    sEndStateCode = objStateCode.ToString
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            ' Joins the two codes with '|': start 'NEW' and end 'DONE' give 'NEW|DONE', and a
            ' missing code leaves its side empty, as in '|DONE' or '|'.
            Return sStartStateCode & "|" & sEndStateCode

        End Function

        Private Function WFDeleteStateStep() As Boolean

            Dim strQuery As New StringBuilder

            Dim objDBAccess As DataAccess.DBAccess = Nothing, arrParams As New ArrayList

            Try
                objDBAccess = New DataAccess.DBAccess

                ' Marks the step deleted instead of removing the row, recording ResourceId and the
                ' server time.
                strQuery.Append("UPDATE WorkflowProcessStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepId=? ")

                arrParams.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateStep.ResourceId)))
                arrParams.Add(New DataAccess.CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                ' Every statement goes through ExecuteWithTran on the same DBAccess, so all five
                ' changes are committed together at the end or rolled back together in Catch.
                objDBAccess.ExecuteWithTran(strQuery.ToString, arrParams, CommandType.Text, 0)
                arrParams.Clear()

                strQuery.Replace(strQuery.ToString, String.Empty)
                ' Split decisions that lead to this step are marked deleted as well.
                strQuery.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE NextStepId=? ")

                arrParams.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateStep.ResourceId)))
                arrParams.Add(New DataAccess.CPDBParameter("@NextStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                objDBAccess.ExecuteWithTran(strQuery.ToString, arrParams, CommandType.Text, 0)
                arrParams.Clear()

                strQuery.Replace(strQuery.ToString, String.Empty)
                ' Transitions leaving the step are marked deleted here, and those arriving at it
                ' by the next statement.
                strQuery.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE FromStepId = ? ")

                arrParams.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateStep.ResourceId)))
                arrParams.Add(New DataAccess.CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                objDBAccess.ExecuteWithTran(strQuery.ToString, arrParams, CommandType.Text, 0)
                arrParams.Clear()

                strQuery.Replace(strQuery.ToString, String.Empty)
                strQuery.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ToStepId = ? ")

                arrParams.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateStep.ResourceId)))
                arrParams.Add(New DataAccess.CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                objDBAccess.ExecuteWithTran(strQuery.ToString, arrParams, CommandType.Text, 0)
                arrParams.Clear()

                'Remove the state layout once the state is removed from the state or end flow
                strQuery.Replace(strQuery.ToString, String.Empty)
                ' Layout rows are removed outright, matched by the step id used as ShapeId.
                strQuery.Append("DELETE FROM WorkflowShapeLayout Where ShapeId=?")

                arrParams.Add(New DataAccess.CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                objDBAccess.ExecuteWithTran(strQuery.ToString, arrParams, CommandType.Text, 0)

                ' The commit is reached only after all five statements succeeded.
                objDBAccess.CommitTran()
            Catch ex As Exception
                objDBAccess.RollbackTran()
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return True
        End Function
#Region "Helper Functions"

        ''' <summary>
        ''' Returns the ids of transitions that start or end at the current step, joined with '|'.
        ''' </summary>
        Private Function GetConnectedTransitionsHelper() As String
            Dim oIDR As IDataReader = Nothing, strQuery As New StringBuilder, strTransitionXML As New StringBuilder
            Dim objDBAccess As DataAccess.DBAccess = Nothing, arrParams As New ArrayList

            Try
                objDBAccess = New DataAccess.DBAccess

                'Get all the transitions connected to the step
                strQuery.Append("SELECT TransitionId FROM WorkflowProcessStepTransition WHERE  FromStepId=? UNION ")
                strQuery.Append("SELECT TransitionId FROM WorkflowProcessStepTransition WHERE  ToStepId=? ")

                arrParams.Add(New DataAccess.CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                arrParams.Add(New DataAccess.CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(structStateStep.ProcessStepId)))
                oIDR = objDBAccess.ExecuteReader(strQuery.ToString, arrParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arrParams.Clear()

                ' The first value is written bare and each later one is prefixed with '|', so rows
                ' T1, T2, T3 give 'T1|T2|T3' and no rows give an empty string.
                If oIDR.Read Then
                    strTransitionXML.Append(oIDR.GetValue(0).ToString)
                    While oIDR.Read()
                        strTransitionXML.Append("|" & oIDR.GetValue(0).ToString())
                    End While
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader is closed if still open and then disposed, which with CloseConnection
                ' also closes its connection, before the DBAccess is released.
                If oIDR IsNot Nothing Then
                    If Not oIDR.IsClosed Then
                        oIDR.Close()
                    End If
                    oIDR.Dispose()
                    oIDR = Nothing
                End If

                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return strTransitionXML.ToString
        End Function

        Private Function GetAllStateHelper(Optional ByVal ProcessStepId As String = "") As String
            Dim oIDR As IDataReader = Nothing, strQuery As New StringBuilder

            Dim objDBAccess As DataAccess.DBAccess = Nothing, arrParams As New ArrayList
            Dim strTransitionXML As New StringBuilder

            Try
                objDBAccess = New DataAccess.DBAccess

                'Get the codes of all the states in the process
                With strQuery
                    ' ISNULL turns a missing code into a single space, so each row still takes one
                    ' slot in the joined string.
                    .Append("SELECT isnull(code,' ')  From WorkflowProcessStep where wfprocessid=? and deleted=0")
                    ' This check adds the second ? marker and the matching check below adds its
                    ' parameter; the two must stay in step or marker and parameter counts would
                    ' differ.
                    If ProcessStepId.Trim().Length > 0 Then
                        .Append(" and ProcessStepId <>  ? ")
                    End If
                End With


                ' The process comes from structStateStep.WFProcessId rather than from an argument,
                ' so it must be set before GetAllState is read.
                arrParams.Add(New DataAccess.CPDBParameter("@wfprocessid", DbType.Guid, Utility.GetGUID(structStateStep.WFProcessId)))
                If ProcessStepId.Trim().Length > 0 Then
                    arrParams.Add(New DataAccess.CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(ProcessStepId)))
                End If
                oIDR = objDBAccess.ExecuteReader(strQuery.ToString, arrParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arrParams.Clear()

                ' Joined the same way as the transition ids: codes 'A', 'B' and a null code give
                ' 'A|B| '.
                If oIDR.Read Then
                    strTransitionXML.Append(oIDR.GetValue(0).ToString)
                    While oIDR.Read()
                        strTransitionXML.Append("|" & oIDR.GetValue(0).ToString())
                    End While
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If oIDR IsNot Nothing Then
                    If Not oIDR.IsClosed Then
                        oIDR.Close()
                    End If
                    oIDR.Dispose()
                    oIDR = Nothing
                End If

                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return strTransitionXML.ToString
        End Function

#End Region

#Region "Structures"
        ''' <summary>
        ''' A value type: assigning it copies all six strings, so changes to a copy do not reach
        ''' structStateStep.
        ''' </summary>
        Public Structure StateStep
            Public ProcessStepId As String
            Public WFProcessId As String
            ''' <summary>
            ''' Filled only by WFGetStateStep; neither the insert nor the update writes it.
            ''' </summary>
            Public StateDefinitionID As String
            Public Name As String
            Public Code As String
            Public ResourceId As String

        End Structure


#End Region
    End Class

End Namespace
