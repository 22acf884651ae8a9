Option Strict On
Option Explicit On
Imports System.Text
Imports Albezo.Workflow.Instance
Imports System.Data.SqlClient
Imports Albezo.Workflow.ProcessInstance
Imports Albezo.Workflow.Shapes.ShapeBase
Imports Albezo.Workflow.Log
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Namespace Workflow.Shapes
    ''' -----------------------------------------------------------------------------
    ''' Class		:   Notification
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>This class implements the notification process in the workflow. It processes the shape
    ''' by assigning the shape to the appropriate ResourceId and sending an appropriate email.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class Notification
        Inherits ShapeBase

        ''' ----------------------------------------------------------------------------
        ''' <summary>Variable to store a constant value.</summary>
        '''----------------------------------------------------------------------------
        Private Const NULL_ID As String = "00000000-0000-0000-0000-000000000000"
        ''' ----------------------------------------------------------------------------
        ''' <summary>Variable to store a constant value.</summary>
        '''----------------------------------------------------------------------------
        Private Const MULTIPLE_RESOURCE As String = "MULTIPLE_RSR"

        ''' ----------------------------------------------------------------------------
        ''' <summary>Constructor for the Notification class.</summary>
        '''----------------------------------------------------------------------------
        Public Sub New()
            ' The step is finished by the system: mail, status and transition all happen in one
            ' Process call.
            Me.ShapeActionType = ShapeType.SYSTEM_ACTIONED
            Me.ShapeDescription = Shape.Notification
            Me.IsEndStep = False
        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>Process the Notification Shape. The Notification Shape sends an appropriate email
        ''' and updates the resource to a specific ResourceId for sending the information to the
        ''' dependant ResourceId.</summary>
        ''' <params>
        '''     <param name="oToken">Security Token</param>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Public Overrides Sub Process(ByVal oToken As Albezo.Core.SecurityToken, ByVal sStepInstanceId As String, Optional ByVal hashStepId As Hashtable = Nothing)
            Dim ProcessStep As New Albezo.Workflow.Instance.ProcessStep(sStepInstanceId, MyBase.ConnString, MyBase.sProviderString)

            '''' If the DB connection string has been passed into the core,
            '''' use it while creating the instances of DBAccess and ProcessLog
            Dim ProcessLog As Albezo.Workflow.ProcessInstance.ProcessLog = Nothing


            '''' Declaration of Log.Entry instance
            Dim log As New Entry()
            '''' Initialize 'Execution begin date and time'.
            Dim logentry As New Entry.EntryInfo()

            '''' Validate Token
            If oToken Is Nothing Then Throw New ArgumentException()


            ' Order matters. System defined participants are replaced by concrete resources first,
            ' so the notify rows are resolved before SendEmail runs; only then is the status set
            ' and the transition processed. An error after the e-mail is sent still cancels the
            ' process, but the mail has already gone.
            Try

                '''' Create instance of ProcessLog
                If ConnString = String.Empty Then
                    ''''' Create a new instance of the ProcessLog Class
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog()
                Else
                    '''' Create a new instance of the ProcessLog Class
                    ProcessLog = New Albezo.Workflow.ProcessInstance.ProcessLog(MyBase.ConnString, MyBase.sProviderString)

                    '''' Pass the connection string to the ProcessStep and log entry instances
                    ProcessStep.sConnString = MyBase.ConnString
                    ProcessStep.sProviderString = MyBase.sProviderString

                    log.sConnString = MyBase.ConnString
                    log.sProviderString = MyBase.sProviderString
                End If

                '' Update the System-Defined resources with the relevant ResourceId.
                AssignSystemDefinedResource(oToken, ProcessStep, sStepInstanceId)

                '' Update the notification information and send the email.
                ProcessNotification(oToken, ProcessStep, sStepInstanceId)

                ' Read after the e-mail and before StatusStep, so StartTime reflects the log
                ' before this call changes the status.
                logentry = log.GetLogDetailInfo(sStepInstanceId)
                '''' Gets the procesess step log detail info.

                '''' Set the 'Execution begin date and time' of the step.
                ProcessLog.StartTime = logentry.StepStartTime

                '''' Update the status of the particular step to "Stared".
                If hashStepId Is Nothing Then

                    ' Both branches update the status the same way; hashStepId only selects the
                    ' Process overload.
                    ProcessStep.StatusStep(oToken, sStepInstanceId)

                    '''' Process Transition from Current Step to the Following Step
                    ProcessStep.Process(oToken, Me)
                Else

                    ProcessStep.StatusStep(oToken, sStepInstanceId)

                    '''' Process Transition from Current Step to the Following Step
                    ProcessStep.Process(oToken, Me, hashStepId)
                End If
                '''' Create a log for the Notification Step.
                ProcessLog.WFCreateNotificationStepLog(oToken, sStepInstanceId)
            Catch ex As Exception
                '''' Create a log for the error.
                ProcessLog.WFCreateErrorLog(oToken, sStepInstanceId, ex.Message)

                ' Every step of the owning process instance is cancelled. An empty id is passed
                ' when the step row no longer exists.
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

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method retrieves the Staff Data Reference (SDR) value for
        ''' a participant code, by querying the Workflow Participants table. The SDR value is
        ''' picked up from the joined table corresponding to the Updated By Field in the
        ''' Workflow Process Step Instance table, as per the Lookup Statement provided
        ''' for the participant by the implementation team.</summary>
        ''' <params>
        '''     <param name="sPreviousStepId">Step Instance Id of the Previous Step</param>
        '''     <param name="sParticipantCode">Notification Participant Code</param>
        ''' </params>
        ''' <returns>SDR of the specified participant</returns>
        '''----------------------------------------------------------------------------
        Private Function GetSDRValue(ByVal sPreviousStepId As String, ByVal sParticipantCode As String) As String
            '''' Declare new instance of the DBAccess Class.
            Dim dbaccess As CommonServices.DataAccess.DBAccess = Nothing
            ' Three chained lookups, each returning NULL_ID when it yields nothing: who updated
            ' the previous step, the LookupStatement for the participant code, then that statement
            ' run with the updater as @ResourceId.
            Dim arrParams As New ArrayList()
            Dim sbSQL As New System.Text.StringBuilder
            Dim oResult As Object
            Dim sResourceId As String = String.Empty

            Try

                If ConnString = String.Empty Then
                    '''' Create a new instance of the DBAccess Class
                    dbaccess = New DBAccess()
                Else
                    '''' Create a new instance of the DBAccess Class using the connection string
                    dbaccess = New CommonServices.DataAccess.DBAccess(ConnString, sProviderString)
                End If

                '' Determine the resource who updated the Previous Step.
                sbSQL.Append("SELECT UpdatedBy FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?")
                ' sPreviousStepId is a step instance id. Its UpdatedBy value is the resource the
                ' lookup starts from.
                arrParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sPreviousStepId)))

                oResult = dbaccess.ExecuteScalar(sbSQL.ToString, arrParams, CommandType.Text, 0)
                If Not oResult Is Nothing Then
                    sResourceId = oResult.ToString
                    '''' Determine the lookup statement for the SDR from the Participants table
                    '''' The lookup statement will indicate the table and field to join to.
                    sbSQL.Replace(sbSQL.ToString, String.Empty)
                    ' The builder was emptied just above. Replace is valid there because the prior
                    ' statement is never empty.
                    sbSQL.Append("SELECT LookupStatement FROM WorkflowParticipants  WITH (NOLOCK) WHERE Code=?")

                    arrParams = New ArrayList()
                    arrParams.Add(New CPDBParameter("@Code", DbType.String, sParticipantCode))

                    oResult = dbaccess.ExecuteScalar(sbSQL.ToString, arrParams, CommandType.Text, 0)
                    If Not oResult Is Nothing Then
                        '''' Use the joined field value and ResourceId of the Previous Step to 
                        '''' get the SDR for the resource
                        sbSQL.Replace(sbSQL.ToString, String.Empty)
                        ' The stored LookupStatement text becomes the whole query. It must take a
                        ' single @ResourceId parameter and return one value.
                        sbSQL.Append(oResult.ToString)

                        arrParams = New ArrayList()
                        ' Example: if the previous step was updated by resource R, the statement
                        ' runs with @ResourceId = R, and the first column of its first row is
                        ' returned as the resource.
                        arrParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))

                        oResult = dbaccess.ExecuteScalar(sbSQL.ToString, arrParams, CommandType.Text, 0)
                        If Not oResult Is Nothing Then
                            Return oResult.ToString
                        Else
                            ''' Return the code for a NULL value.
                            Return NULL_ID
                        End If
                    Else
                        ''' Return the code for a NULL value.
                        Return NULL_ID
                    End If

                Else
                    ''' Return the code for a NULL value.
                    Return NULL_ID
                End If

            Catch ex As Exception
                '''' Throw an exception.
                Throw New Exception(ex.Message, ex.InnerException)

                '''' Release the resources used by the DBAccess.
            Finally
                If Not dbaccess Is Nothing Then
                    dbaccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method determines whether a Notification participant is a 
        ''' System Defined Resource (SDR). Returns a Boolean value.</summary>
        ''' <params>
        '''     <param name="sNotificationId">Instance of the Process Notifications Table</param>
        '''     <param name="sProcessStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        ''' <returns>True if the participant is a System Defined Resource</returns>
        '''----------------------------------------------------------------------------
        Private Function IsSystemDefinedResource(ByVal sNotificationId As String, ByVal sProcessStepInstanceId As String) As Boolean
            '''' Declare new instance of the DBAccess Class.
            Dim dbaccess As CommonServices.DataAccess.DBAccess = Nothing

            ' True when the notify row for this notification and step exists with ParticipantType
            ' 'SDR'. Once AssignSystemDefinedResource rewrites a row to 'RES', it no longer
            ' counts.
            Dim arrParams As New ArrayList
            Dim sbSQL As New System.Text.StringBuilder
            Dim oResult As Object

            Try

                If ConnString = String.Empty Then
                    '''' Create a new instance of the DBAccess Class
                    dbaccess = New CommonServices.DataAccess.DBAccess()
                Else
                    '''' Create a new instance of the DBAccess Class using the connection string
                    dbaccess = New CommonServices.DataAccess.DBAccess(ConnString, sProviderString)
                End If

                ' The trailing and leading spaces keep the placeholder and "and" apart when the
                ' two fragments are joined.
                sbSQL.Append("SELECT 1 FROM WorkflowProcessNotifyInstance  WITH (NOLOCK) WHERE NotificationId=? ")
                sbSQL.Append(" and ParticipantType=? and ProcessStepInstanceId=?")

                arrParams.Add(New CPDBParameter("@NotificationId", DbType.Guid, Utility.GetGUID(sNotificationId)))
                arrParams.Add(New CPDBParameter("@ParticipantType", DbType.String, "SDR"))
                arrParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))

                oResult = dbaccess.ExecuteScalar(sbSQL.ToString, arrParams, CommandType.Text, 0)
                ' Any value back means a match; Nothing means no matching row.
                If Not oResult Is Nothing Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                '''' Throw an exception.
                Throw New Exception(ex.Message, ex.InnerException)

                '''' Release the resources used by the DBAccess.
            Finally
                If Not dbaccess Is Nothing Then
                    dbaccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method updates the Notification of the System Defined Resource
        ''' by calling the GetSystemDefinedResource method in the ProcessStep class. It
        ''' contains the logic which will determine the SDR and assign it as the value to
        ''' the notification.</summary>
        ''' <params>
        '''     <param name="oToken">Security Token</param>
        '''     <param name="oProcessStep">Instance of the Processstep Class</param>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Private Sub AssignSystemDefinedResource(ByVal oToken As Albezo.Core.SecurityToken, ByVal oProcessStep As Albezo.Workflow.Instance.ProcessStep, ByVal sStepInstanceId As String)

            '''' Declare new instance of the DBAccess Class.
            Dim dbaccess As CommonServices.DataAccess.DBAccess = Nothing
            ' A second DBAccess carries the updates because the first one's connection stays busy
            ' with the open reader for the whole loop. ADO.NET allows one open reader per
            ' connection unless MARS is enabled.
            Dim dbaccessSDR As CommonServices.DataAccess.DBAccess = Nothing

            Dim arrParams As New ArrayList
            Dim sbSQL As New System.Text.StringBuilder
            Dim sbSDRInstances As New System.Text.StringBuilder
            Dim dr As IDataReader = Nothing
            Dim sAssignedResourceId As String = String.Empty


            Try
                If ConnString = String.Empty Then
                    '''' Create a new instance of the DBAccess Class
                    dbaccess = New CommonServices.DataAccess.DBAccess()
                    dbaccessSDR = New CommonServices.DataAccess.DBAccess()
                Else
                    '''' Create a new instance of the DBAccess Class using the connection string
                    dbaccess = New CommonServices.DataAccess.DBAccess(ConnString, sProviderString)
                    dbaccessSDR = New CommonServices.DataAccess.DBAccess(ConnString, sProviderString)
                End If

                ''Build the query to get the required participants
                sbSQL.Append("SELECT PreviousStepId, ParticipantCode, NotificationId, ProcessStepInstanceId FROM WorkflowProcessNotifyInstance WHERE ProcessStepInstanceId=?")

                arrParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))

                ' With CommandBehavior.CloseConnection, closing the reader in Finally also closes
                ' its connection.
                dr = dbaccess.ExecuteReader(sbSQL.ToString, arrParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' Built once, outside the loop, and handed to GetSystemDefinedResource. Its only
                ' placeholder is the ? for wpni.ProcessStepInstanceId.
                sbSDRInstances.Append("SELECT wpd.EntityId, wpd.Entity, wpni.ParticipantCode FROM WorkflowProcessNotifyInstance wpni  WITH (NOLOCK) JOIN ")
                sbSDRInstances.Append("WorkflowProcessStepInstance wps  WITH (NOLOCK) ON wpni.ProcessStepInstanceId=wps.ProcessStepInstanceId JOIN ")
                sbSDRInstances.Append("WorkflowProcessInstance wpd  WITH (NOLOCK) ON wps.WFProcessId=wpd.WFProcessId ")

                sbSDRInstances.Append("WHERE wpni.ProcessStepInstanceId=? ")
                sbSDRInstances.Append("and wpni.ParticipantType='SDR'")

                ' Reader columns: 0 PreviousStepId, 1 ParticipantCode, 2 NotificationId, 3
                ' ProcessStepInstanceId. IsSystemDefinedResource opens its own connection for
                ' every row.
                While dr.Read
                    ''Check for the system defined participants
                    If (IsSystemDefinedResource(dr.GetValue(2).ToString, dr.GetValue(3).ToString)) Then
                        ' With PreviousStepId equal to NULL_ID, the resource comes from
                        ' GetSystemDefinedResource using the query built above; otherwise it comes
                        ' from whoever updated the previous step. The comparison ignores case.
                        If String.Compare(dr.GetValue(0).ToString, NULL_ID, True) = 0 Then
                            ''if the resource is not assigned and notification assignee for a step is chosen as system defined resource, default resource id will be logged in wfProcessLog
                            sAssignedResourceId = oProcessStep.GetSystemDefinedResource(oToken, sStepInstanceId, sbSDRInstances.ToString)
                        Else
                            ' GetString needs a non-NULL ParticipantCode; a NULL ends up in the
                            ' Catch and is rethrown.
                            sAssignedResourceId = GetSDRValue(dr.GetValue(0).ToString, dr.GetString(1))
                        End If

                        ' Two results leave the row untouched and still typed 'SDR':
                        ' MULTIPLE_RESOURCE, compared case-sensitively, and NULL_ID, compared
                        ' case-insensitively.
                        If String.Compare(sAssignedResourceId, MULTIPLE_RESOURCE) <> 0 AndAlso String.Compare(sAssignedResourceId, NULL_ID, True) <> 0 Then
                            sbSQL.Replace(sbSQL.ToString, String.Empty)
                            ' Rewriting the row as 'RES' with an empty code turns it into a plain
                            ' resource assignment. IsSystemDefinedResource no longer matches it,
                            ' so later runs skip it.
                            sbSQL.Append("UPDATE WorkflowProcessNotifyInstance SET ParticipantId=?, ParticipantType=?, ParticipantCode=? WHERE ProcessStepInstanceId=? and ")
                            sbSQL.Append("NotificationId=?")

                            arrParams = New ArrayList
                            arrParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, Utility.GetGUID(sAssignedResourceId)))
                            arrParams.Add(New CPDBParameter("@ParticipantType", DbType.String, "RES"))
                            arrParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, String.Empty))
                            arrParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                            ' NotificationId is passed as read from the reader, without GetGUID.
                            arrParams.Add(New CPDBParameter("@NotificationId", DbType.Guid, dr.GetValue(2)))

                            dbaccessSDR.ExecuteNonQuery(sbSQL.ToString, arrParams, CommandType.Text, 0)

                        End If
                    End If
                End While
            Catch ex As Exception
                '''' Throw an exception.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader is closed before either DBAccess is released.
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                '''' Release the resources used by the DBAccess.
                If Not dbaccess Is Nothing Then
                    dbaccess.ReleaseObjects()
                End If
                If Not dbaccessSDR Is Nothing Then
                    dbaccessSDR.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>This method sends the notification email after querying the Process
        ''' Notifications table for the notification to be sent against the Step Instance ID.</summary>
        ''' <params>
        '''     <param name="oToken">Security Token</param>
        '''     <param name="oProcessStep">Instance of the Processstep Class</param>
        '''     <param name="sStepInstanceId">Instance of the Process Step Table</param>
        ''' </params>
        '''----------------------------------------------------------------------------
        Private Sub ProcessNotification(ByVal oToken As Albezo.Core.SecurityToken, ByVal oProcessStep As Albezo.Workflow.Instance.ProcessStep, ByVal sStepInstanceId As String)

            '''' Call the SendEmail() method defined in ProcessStep class
            oProcessStep.SendEmail(oToken, sStepInstanceId, "")
        End Sub
    End Class
End Namespace
