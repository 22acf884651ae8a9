Option Strict On
Option Explicit On
Imports Albezo.Workflow.Instance
Imports Albezo.Workflow.Shapes.ShapeBase
Imports Albezo.Workflow.ProcessInstance
Imports Albezo.Workflow.Log
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Namespace Workflow.Shapes
    ''' -----------------------------------------------------------------------------
    ''' Class:	Approve
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Class file is used to Process the Workflow shape 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class Approve
        Inherits ShapeBase

        ''' ----------------------------------------------------------------------------
        ''' <summary>Initializes the Shape and set the ShapeActionType, ShapeDescription 
        ''' and IsEndStep.  Approve is configured to be completed by the user at runtime.
        ''' </summary>
        '''----------------------------------------------------------------------------
        Public Sub New()
            ' Unlike the system-actioned shapes, Process here calls neither StatusStep nor a step
            ' log. It only hands the shape to ProcessStep.Process, and the step then waits for the
            ' user.
            Me.ShapeActionType = ShapeType.USER_ACTIONED
            Me.ShapeDescription = Shape.Status
            Me.IsEndStep = False
        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>The Process() method inherited from the ShapeBase class is overrided 
        ''' in this method with specific input parameters.</summary>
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

            '''' Decleration for initialization of Log.Entry instance
            Dim log As New Entry()


            '''' If the securioty token  is nothing throws back an ArgumentException.
            If oToken Is Nothing Then Throw New ArgumentException()

            ' Errors are logged against the step, then the whole process is cancelled and the
            ' exception rethrown to the caller.
            Try

                '''' Create an instance of the process.                
                If ConnString = String.Empty Then
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog()

                Else
                    '''' Create a new instance of the ProcessLog Class
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog(MyBase.ConnString, MyBase.sProviderString)
                    ProcessStep.sConnString = MyBase.ConnString
                    ProcessStep.sProviderString = MyBase.sProviderString

                    '''' Create log entry
                    log.sConnString = MyBase.ConnString
                    log.sProviderString = MyBase.sProviderString
                End If

                ' hashStepId only decides which Process overload is called; nothing else differs
                ' between the branches.
                If hashStepId Is Nothing Then

                    '''' Process the shape.
                    ProcessStep.Process(oToken, Me)
                Else

                    '''' Process the shape.
                    ProcessStep.Process(oToken, Me, hashStepId)
                End If
            Catch ex As Exception
                '''' Create a log for the error.
                ProcessLog.WFCreateErrorLog(oToken, sStepInstanceId, ex.Message)

                ' Every step of the owning process instance is cancelled, not just this one. An
                ' empty id is passed when the step row no longer exists.
                ProcessStep.CancelSteps(oToken, ProcessInstanceId(sStepInstanceId))

                Throw ex

            End Try

        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method takes the Step Instance ID (or GUID) passed to it as an 
        ''' input parameter and uses it to query the WorkflowProcessStepInstance table 
        ''' for the associated WfProcessId</summary>
        ''' <params>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Private Function ProcessInstanceId(ByVal sStepInstanceId As String) As String

            ' Same lookup as in the other shape classes; each keeps its own copy, so changes must
            ' be made in every one.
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
