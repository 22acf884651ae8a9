Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports Albezo.Workflow.ProcessInstance
Imports Albezo.Workflow.Instance
Imports Albezo.Workflow.Shapes.ShapeBase
Imports Albezo.Workflow.Log
Imports Albezo.CommonServices
Namespace Workflow.Shapes
    ''' -----------------------------------------------------------------------------
    ''' Class:	Action
    ''' 
    ''' -----------------------------------------------------------------------------
    Public Class [Action]
        Inherits ShapeBase

        ''' ----------------------------------------------------------------------------
        ''' <summary>Variable to store the Stored Procedure Return value, which will be
        ''' used to evaluate the Decision Logic</summary>
        '''----------------------------------------------------------------------------
        Private sStoredProcedureReturnValue As String = String.Empty

        ''' ----------------------------------------------------------------------------
        ''' <summary>Initializes the Shape and set the ShapeActionType, ShapeDescription 
        ''' and IsEndStep. Since the Action is completed by the system at runtime,
        ''' Action Type is specified as System Actioned
        ''' </summary>
        '''----------------------------------------------------------------------------
        Public Sub New()
            ' The step is finished by the system, so Process below sets the status and runs the
            ' transition in the same call instead of waiting for a user.
            Me.ShapeActionType = ShapeType.SYSTEM_ACTIONED
            Me.ShapeDescription = Shape.Action
            Me.IsEndStep = False
        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>The Process() method inherited from the ShapeBase class is overrided 
        ''' in this method be specific input parameters.</summary>
        ''' <params>
        '''     <param name="oToken">Security Token</param>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        ''' <remarks>
        ''' The configured stored procedure is executed and its return value is saved
        ''' before the transition to the following steps is processed.
        ''' </remarks>
        '''----------------------------------------------------------------------------
        Public Overrides Sub Process(ByVal oToken As Albezo.Core.SecurityToken, ByVal sStepInstanceId As String, Optional ByVal hashStepId As Hashtable = Nothing)
            ' Created outside the Try so the Catch below can use it to cancel the process.
            Dim ProcessStep As New Albezo.Workflow.Instance.ProcessStep(sStepInstanceId, MyBase.ConnString, MyBase.sProviderString)

            '''' If the DB connection string has been passed into the core,
            '''' use it while creating the instances of DBAccess and ProcessLog
            Dim ProcessLog As Albezo.Workflow.ProcessInstance.ProcessLog = Nothing
            '''' Declaration of Log.Entry instance
            Dim log As New Entry()
            '''' Initialize 'Execution begin date and time'.
            Dim logentry As New Entry.EntryInfo()
            '''' If the security token is nothing throw back an ArgumentException.
            If oToken Is Nothing Then Throw New ArgumentException()
            ' Any failure from here on is logged against the step, every step of the owning
            ' process instance is cancelled, and the exception is rethrown to the caller.
            Try

                '''' Create the ProcessLog object.
                If ConnString = String.Empty Then
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog()
                Else
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog(MyBase.ConnString, MyBase.sProviderString)
                    log.sConnString = MyBase.ConnString
                    log.sProviderString = MyBase.sProviderString
                    ProcessStep.sConnString = MyBase.ConnString
                    ProcessStep.sProviderString = MyBase.sProviderString
                End If

                ' A False result means no process instance row or no ActionSP row was found. The
                ' step then gets no status update, no transition and no log, and no exception is
                ' raised. The save must stay ahead of ProcessStep.Process so the result is in the
                ' table before the flow reaches the Decision.
                If ExecuteStoredProcedure(sStepInstanceId) Then
                    ''' Save the Stored Procedure Return Value to the 
                    ''' WorkflowProcessStepInstance table, which will be used to 
                    ''' determine the outcome, once the Decision is evaluated
                    SaveStoredProcedureReturnValue(sStepInstanceId)

                    ' Read before StatusStep runs, so StartTime comes from the step log as it
                    ' stood before this call changed the status.
                    logentry = log.GetLogDetailInfo(sStepInstanceId)
                    '''' Gets the procesess step log detail info.

                    '''' Set the 'Begin execution date and time' of the step.
                    ProcessLog.StartTime = logentry.StepStartTime

                    ' Both branches update the status the same way; hashStepId only decides which
                    ' Process overload receives it.
                    If hashStepId Is Nothing Then
                        ProcessStep.StatusStep(oToken, sStepInstanceId)
                        '''' Update the status of the paricular step to "Stared".
                        ProcessStep.Process(oToken, Me)
                        '''' process the transition between the current shape and follwing shapes.
                    Else
                        ProcessStep.StatusStep(oToken, sStepInstanceId)
                        '''' Update the status of the paricular step to "Stared".
                        ProcessStep.Process(oToken, Me, hashStepId)
                        '''' process the transition between the current shape and follwing shapes.
                    End If


                    '''' Create a log for the PROCESSLOGIC.
                    ProcessLog.WFCreateLogicExecStepLog(oToken, sStepInstanceId)
                End If

            Catch ex As Exception
                '''' Create a log for the error.
                ProcessLog.WFCreateErrorLog(oToken, sStepInstanceId, ex.Message)

                ' Only the steps are cancelled; the stored procedure has already run and its saved
                ' result is not touched here. If the step row is gone, ProcessInstanceId gives an
                ' empty string and that is what CancelSteps receives.
                ProcessStep.CancelSteps(oToken, ProcessInstanceId(sStepInstanceId))

                Throw ex

            End Try

        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method takes the Step Instance ID (or GUID) passed to it as an 
        ''' input parameter and uses it to query the WorkflowProcessStepInstance table 
        ''' for the associated ProcessStepInstanceId. Once the record matching the 
        ''' criteria is found, the column StoredProcedureResult is updated to match the
        ''' variable sStoredProcedureReturnValue</summary>
        ''' <params>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Private Sub SaveStoredProcedureReturnValue(ByVal sStepInstanceId As String)

            ' Uses its own DBAccess and releases it in Finally, also when the update fails.
            Dim dbaccess As CommonServices.DataAccess.DBAccess = Nothing

            Dim arrParams As New ArrayList
            Dim sbSQL As New System.Text.StringBuilder

            Try
                '''' If connection string is empty create
                '''' a new instance of the DBAccess Class.
                If ConnString = String.Empty Then
                    '''' Create a new instance of the DBAccess Class
                    dbaccess = New CommonServices.DataAccess.DBAccess()
                Else
                    '''' Create a new instance of the DBAccess Class using the connection string
                    dbaccess = New CommonServices.DataAccess.DBAccess(ConnString, sProviderString)
                End If

                ''' Prepare to update the entry into the table corresponding to the passed step.

                sbSQL.Append("UPDATE WorkflowProcessStepInstance SET StoredProcedureResult=? WHERE ProcessStepInstanceId=?")

                ' Writes whatever the field holds at call time, so it depends on
                ' ExecuteStoredProcedure having run just before on this instance.
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@StoredProcedureResult", DbType.String, sStoredProcedureReturnValue))
                ' An id with no matching row simply updates nothing.
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))

                dbaccess.ExecuteNonQuery(sbSQL.ToString, arrParams, CommandType.Text, 0)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dbaccess Is Nothing Then
                    dbaccess.ReleaseObjects()
                End If
            End Try

        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method takes the Step Instance ID (or GUID) passed to it as an 
        ''' input parameter and uses it to query the WorkflowProcessStepInstance table 
        ''' for the associated WfProcessId.</summary>
        ''' <params>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Private Function ProcessInstanceId(ByVal sStepInstanceId As String) As String

            ' Maps a step instance to its WFProcessId, the key CancelSteps needs. The same lookup
            ' is repeated in each shape class, so a change here does not reach the others.
            Dim dbaccess As CommonServices.DataAccess.DBAccess = Nothing

            Dim arrParams As New ArrayList
            Dim sSQLStatement As String = String.Empty
            Try
                If ConnString = String.Empty Then
                    dbaccess = New CommonServices.DataAccess.DBAccess()
                Else

                    dbaccess = New CommonServices.DataAccess.DBAccess(ConnString, sProviderString)
                End If
                ' NOLOCK reads without shared locks, so this lookup does not wait on transactions
                ' holding the step row.
                sSQLStatement = "SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"

                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                Dim oProcessInstanceId As Object
                oProcessInstanceId = dbaccess.ExecuteScalar(sSQLStatement.ToString, arrParams, CommandType.Text, 0)
                ' No row gives an empty string rather than an exception.
                If Not oProcessInstanceId Is Nothing Then
                    Return oProcessInstanceId.ToString
                Else
                    Return String.Empty
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not dbaccess Is Nothing Then
                    dbaccess.ReleaseObjects()
                End If

            End Try

        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method executes the specific Stored Procedure and updates the 
        ''' sStoredProcedureReturnValue variable with the return value returned by the 
        ''' stored procedure.</summary>
        ''' <params>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Private Function ExecuteStoredProcedure(ByVal sStepInstanceId As String) As Boolean
            '''' Variable declaration.
            Dim dbaccess As CommonServices.DataAccess.DBAccess = Nothing
            ' Three round trips: the entity of the owning process instance, the ActionSP
            ' configured for the step definition, then the call to that procedure. Either lookup
            ' coming back empty returns False without running anything.
            Dim arrParams As ArrayList = Nothing
            Dim sbSQL As New System.Text.StringBuilder
            Dim dr As IDataReader = Nothing

            Dim sEntityId As String = String.Empty
            Dim sEntity As String = String.Empty
            Dim sActionSP As String = String.Empty

            Try
                '''' If connection string is empty create
                '''' a new instance of the DBAccess Class.
                If ConnString = String.Empty Then
                    '''' Create a new instance of the object.
                    dbaccess = New CommonServices.DataAccess.DBAccess()
                Else
                    '''' Create a new instance of the DBAccess Class using the connection string
                    dbaccess = New CommonServices.DataAccess.DBAccess(ConnString, sProviderString)
                End If

                '''' Build the SQL statement and get the values of sEntityId and sEntity variable.
                sbSQL.Append("SELECT EntityId, Entity FROM WorkflowProcessInstance WHERE WFProcessId = (")
                sbSQL.Append("SELECT WFProcessId FROM WorkflowProcessStepInstance WHERE ProcessStepInstanceId=?)")

                arrParams = New ArrayList()
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))

                dr = dbaccess.ExecuteReader(sbSQL.ToString, arrParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ''' Variable to check for existence of a record.
                If dr.Read Then
                    sEntityId = dr.GetValue(0).ToString
                    ' GetString needs a non-NULL Entity; a NULL here ends up in the Catch and is
                    ' rethrown.
                    sEntity = dr.GetString(1)
                Else
                    ' Exit Function still runs the Finally below, which closes this reader.
                    ExecuteStoredProcedure = False
                    Exit Function
                End If

                ''' Release the resources used by the DataReader created above.
                If Not dr Is Nothing Then
                    ' Closed before the next query, since with CommandBehavior.CloseConnection the
                    ' reader holds its connection open until it is closed.
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If

                ''' Release the resources used by the DBAccess.
                If Not dbaccess Is Nothing Then
                    dbaccess.ReleaseObjects()
                End If

                ' Empties the builder. Replace needs a non-empty old value, which the previous
                ' statement always provides here.
                sbSQL.Replace(sbSQL.ToString, String.Empty)

                '''' Build the SQL statement and gets the ActionSP.
                sbSQL.Append("SELECT ActionSP FROM WorkflowProcessActionStep WHERE ProcessStepId = (")
                sbSQL.Append("SELECT ProcessStepId FROM WorkflowProcessStepInstance WHERE ProcessStepInstanceId=?)")

                arrParams = New ArrayList()
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))

                '''' Execute the query.
                Dim oResult As Object
                ' The lookup goes through the step definition (ProcessStepId), not the instance,
                ' so every instance of the same step runs the same procedure.
                oResult = dbaccess.ExecuteScalar(sbSQL.ToString, arrParams, CommandType.Text, 0)

                If Not oResult Is Nothing Then
                    sActionSP = oResult.ToString
                Else
                    ExecuteStoredProcedure = False
                    Exit Function
                End If

                ''' Assign the values to the parameters required for the Stored Procedure.
                arrParams = New ArrayList
                ' The configured procedure must accept exactly these four parameter names. @StepId
                ' carries the step instance id, not the step definition id.
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId), ParameterDirection.Input))
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, sEntity, ParameterDirection.Input))
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@StepId", DbType.Guid, Utility.GetGUID(sStepInstanceId), ParameterDirection.Input))
                ' The output is declared as a string of at most 255 characters.
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@strOutput", DbType.String, ParameterDirection.Output, 255))

                ''''  Call the stored procedure and which returns a value.
                Dim oReturnValues As Hashtable
                ' sActionSP comes straight from WorkflowProcessActionStep and is used as the
                ' procedure name.
                oReturnValues = dbaccess.ExecuteSPWithOutputValue(sActionSP, arrParams, CommandType.StoredProcedure, 0)

                ''Store the result obtained by executing the Stored Procedure. It will be used to Evaluate the Decision
                If Not oReturnValues Is Nothing Then
                    ' TrimEnd drops trailing blanks, so a padded output such as "YES   " is saved
                    ' as "YES". When no hashtable comes back, the field keeps its value: the one
                    ' from an earlier call on this instance, or an empty string on a fresh one.
                    sStoredProcedureReturnValue = Convert.ToString(oReturnValues("@strOutput")).TrimEnd
                End If

                ' True only means the procedure was called; it says nothing about its output
                ' value.
                Return True

            Catch ex As Exception
                '''' Throw an exception.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                '''' Release the resources  used by the DataReader.
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If

                '''' Release the resources used by the DBAccess.
                If Not dbaccess Is Nothing Then
                    dbaccess.ReleaseObjects()
                End If
            End Try

        End Function

    End Class


End Namespace
