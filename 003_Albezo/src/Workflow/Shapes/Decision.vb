Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports Albezo.Workflow.ProcessInstance
Imports Albezo.Workflow.Instance
Imports Albezo.Workflow.Shapes.ShapeBase
Imports Albezo.Workflow.Log
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Namespace Workflow.Shapes
    ''' -----------------------------------------------------------------------------
    ''' Class:	Decision
    ''' 
    ''' -----------------------------------------------------------------------------
    Public Class Decision
        Inherits ShapeBase

        ''' ----------------------------------------------------------------------------
        ''' <summary>Initializes the Shape and set the ShapeActionType, ShapeDescription 
        ''' and IsEndStep. The Decision is to be evaluated by the system at runtime
        ''' hence, its ActionType is set to SYSTEM_ACTIONED</summary>
        '''----------------------------------------------------------------------------
        Public Sub New()
            ' Runs no stored procedure and reads no result itself. Choosing the following step is
            ' left entirely to ProcessStep.Process with this shape.
            Me.ShapeActionType = ShapeType.SYSTEM_ACTIONED
            Me.ShapeDescription = Shape.Decision
            Me.IsEndStep = False
        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>The Process() method inherited from the ShapeBase class is overrided 
        ''' in this method be specific input parameters.</summary>
        ''' <params>
        '''     <param name="oToken">Security Token</param>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Public Overrides Sub Process(ByVal oToken As Albezo.Core.SecurityToken, ByVal sStepInstanceId As String, Optional ByVal hashStepId As Hashtable = Nothing)

            ' Created outside the Try so the Catch can reach it for cancelling.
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
            ' Any failure is logged against the step, the steps of the owning process instance are
            ' cancelled and the exception is rethrown.
            Try

                ' Connection settings are copied to the log entry and ProcessStep only when one
                ' was passed in; otherwise nothing is copied.
                If ConnString = String.Empty Then
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog()
                Else
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog(MyBase.ConnString, MyBase.sProviderString)
                    log.sConnString = MyBase.ConnString
                    log.sProviderString = MyBase.sProviderString
                    ProcessStep.sConnString = MyBase.ConnString
                    ProcessStep.sProviderString = MyBase.sProviderString
                End If

                '''' Gets the process step log detail info.
                logentry = log.GetLogDetailInfo(sStepInstanceId)
                ''''Set the 'Execution begin date and time' of the step.
                ProcessLog.StartTime = logentry.StepStartTime
                '''' Update the status of the particular step to "Stared".
                If hashStepId Is Nothing Then
                    ' In both branches StatusStep precedes the transition; only the Process
                    ' overload differs by hashStepId. The Decision step log is written after the
                    ' transition, so a failed transition leaves only the error log.
                    ProcessStep.StatusStep(oToken, sStepInstanceId)
                    '''' Process Transition from Current Step to the Following Step
                    ProcessStep.Process(oToken, Me)
                Else
                    ProcessStep.StatusStep(oToken, sStepInstanceId)
                    '''' Process Transition from Current Step to the Following Step
                    ProcessStep.Process(oToken, Me, hashStepId)
                End If
                '''' Create a log for the Decision Step.
                ProcessLog.WFCreateDecisionStepLog(oToken, sStepInstanceId)

            Catch ex As Exception
                '''' Create a log for the error.
                ProcessLog.WFCreateErrorLog(oToken, sStepInstanceId, ex.Message)

                ' ProcessInstanceId yields an empty string when the step row no longer exists, and
                ' CancelSteps receives that.
                ProcessStep.CancelSteps(oToken, ProcessInstanceId(sStepInstanceId))

                Throw ex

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

            ' Same lookup as in the other shape classes; each keeps its own copy.
            Dim dbaccess As DBAccess = Nothing

            Dim arrParams As New ArrayList
            Dim sSQLStatement As String = String.Empty
            Try
                '''' If connection string is empty create
                '''' a new instance of the DBAccess Class.
                If ConnString = String.Empty Then
                    '''' Create a new instance of the object.
                    dbaccess = New DBAccess()
                Else

                    dbaccess = New DBAccess(ConnString, sProviderString)
                End If
                ' NOLOCK reads the step row without taking shared locks.
                sSQLStatement = "SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"

                arrParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                Dim oProcessInstanceId As Object
                oProcessInstanceId = dbaccess.ExecuteScalar(sSQLStatement.ToString, arrParams, CommandType.Text, 0)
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


    End Class
End Namespace
