' Runs a Project step and resolves which shape class handles a given step instance.
' Project.Process opens a process log and a ProcessStep on the shape's connection, copies the
' step's logged start time onto the log, and hands execution to ProcessStep.Process. It then
' writes a completion log entry. On failure it writes an error log, cancels the remaining steps of
' the owning process and rethrows. Provider's constructor must run GetShapeType, GetAssemblyInfo
' and Instance in that order, because each reads fields of structAssemblyInstance that the step
' before it filled.
Imports System.Data.SqlClient
Imports Albezo.Core
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.MemCache

Namespace Workflow.Shapes

    ''' <summary>
    ''' This class contains information of all the values associated with Project shape.
    ''' </summary>
    Public Class Project
        Inherits ShapeBase

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Sub New()
            ' These fields come from ShapeBase; ShapeActionType and IsEndStep already default to
            ' these values there, and ShapeDescription becomes Shape.Project (10).
            Me.ShapeActionType = ShapeBase.ShapeType.USER_ACTIONED
            Me.ShapeDescription = ShapeBase.Shape.Project
            Me.IsEndStep = False
        End Sub

#Region "Process method of Project shape"

        ''' <summary>
        ''' Process method of the project shape
        ''' </summary>
        ''' <param name="oToken">SecurityToken</param>
        ''' <param name="sStepInstanceId">StepInstanceId</param>
        ''' <remarks></remarks>
        Public Overrides Sub Process(ByVal oToken As SecurityToken, ByVal sStepInstanceId As String, Optional ByVal hashStepId As Hashtable = Nothing)
            Dim oStepInstance As Instance.ProcessStep = New Instance.ProcessStep(sStepInstanceId, Me.ConnString, Me.sProviderString)
            Dim oLog As Workflow.ProcessInstance.ProcessLog = Nothing
            Dim objLogEntry As Workflow.Log.Entry = New Workflow.Log.Entry()
            Dim objEntryInfo As Workflow.Log.Entry.EntryInfo = New Workflow.Log.Entry.EntryInfo()

            ' A Nothing token throws before the Try block, so no error log is written and no steps
            ' are cancelled.
            If oToken Is Nothing Then Throw New ArgumentException()

            Try
                'create instance of ProcessLog according to the connection string
                If (Me.ConnString = String.Empty) Then
                    ' With an empty ConnString the parameterless constructors are used, and the
                    ' log entry and step instance get no connection details assigned here.
                    oLog = New Workflow.ProcessInstance.ProcessLog
                Else
                    oLog = New Workflow.ProcessInstance.ProcessLog(Me.ConnString, Me.sProviderString)
                    objLogEntry.sConnString = Me.ConnString
                    objLogEntry.sProviderString = Me.sProviderString
                    oStepInstance.sConnString = Me.ConnString
                    oStepInstance.sProviderString = Me.sProviderString
                End If

                'get the log details of the step instance
                objEntryInfo = objLogEntry.GetLogDetailInfo(sStepInstanceId)
                oLog.StartTime = objEntryInfo.StepStartTime

                'start executing the instance and dispatch all the future events
                If hashStepId Is Nothing Then
                    ' The overload taking hashStepId is used only when the caller supplied one.
                    oStepInstance.Process(oToken, Me)
                Else
                    oStepInstance.Process(oToken, Me, hashStepId)
                End If

                'create log entry in workflowprocessinstancelog when step is completed
                oLog.WFCreateCopyProjectStepLog(oToken, sStepInstanceId)

            Catch exp As Exception
                'create log entry in workflowprocessinstancelog when step is failed
                oLog.WFCreateErrorLog(oToken, sStepInstanceId, exp.Message)

                'cancel subsequent steps in the process 
                oStepInstance.CancelSteps(oToken, ProcessInstanceId(sStepInstanceId))
                ' The exception is rethrown only after the error log and the cancellation have
                ' been attempted, so callers still see the failure.
                Throw exp

            End Try

        End Sub

#End Region

#Region "Private method"

        ''' <summary>
        ''' Get Process instance Id for a step instance Id
        ''' </summary>
        ''' <param name="sStepInstanceId">StepInstance Id</param>
        ''' <returns>Process instance Id </returns>
        ''' <remarks></remarks>
        Private Function ProcessInstanceId(ByVal sStepInstanceId As String) As String
            Dim objDB As DBAccess = Nothing
            Dim objParamList As New ArrayList
            Dim sSQL As String = String.Empty
            Try
                If (Me.ConnString = String.Empty) Then
                    objDB = New DBAccess()
                Else
                    objDB = New DBAccess(Me.ConnString, Me.sProviderString)
                End If

                ' NOLOCK reads without taking shared locks, so the row can be read while other
                ' transactions hold it.
                sSQL = "SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"
                ' The string id is passed as a Guid-typed parameter.
                objParamList.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, GetGUID(sStepInstanceId)))

                Dim oRetval As Object = objDB.ExecuteScalar(sSQL.ToString(), objParamList, System.Data.CommandType.Text, 0)
                ' No result yields an empty string instead of an exception. A DBNull value also
                ' becomes an empty string, because DBNull.ToString returns "".
                If Not (oRetval Is Nothing) Then
                    Return oRetval.ToString()
                Else
                    Return String.Empty
                End If

            Catch exp As Exception
                ' The new exception carries the caught message and that exception's
                ' InnerException, not the caught exception itself.
                Throw New Exception(exp.Message, exp.InnerException)
            Finally
                If Not objDB Is Nothing Then
                    ' This runs after either Return above as well as after a failure, so the data
                    ' access object is always released.
                    objDB.ReleaseObjects()
                End If
            End Try

        End Function

#End Region

    End Class


    ''' <summary>
    ''' This class contains information of all the values associated with Provider.
    ''' </summary>
    Public Class Provider

        ''' <summary>
        ''' Lookup state that the constructor fills in stages: the step id, then the shape code,
        ''' then the assembly and class names.
        ''' </summary>
        Structure AssemblyData
            Public StepInstanceId As String
            Public ShapeType As String
            Public ShapeDLL As String
            Public ShapeClass As String
        End Structure

        Private structAssemblyInstance As AssemblyData
        ''' <summary>
        ''' Declared as Object, so the created shape's members are reached through late binding.
        ''' </summary>
        Public oShape As Object

        ''' <summary>
        ''' Creates an instance of the shape on the basis of information stored for the step
        ''' </summary>
        ''' <param name="oToken">SecurityToken</param>
        ''' <param name="sStepInstanceId">StepInstanceId</param>
        ''' <param name="sConnectionString">ConnectionString</param>
        ''' <param name="sProviderString">ProviderString</param>
        ''' <remarks></remarks>
        Sub New(ByVal oToken As SecurityToken, ByVal sStepInstanceId As String, Optional ByVal sConnectionString As String = "", Optional ByVal sProviderString As String = "SqlClient")
            ' StepInstanceId must be set first because GetShapeType reads it. ShapeType must
            ' follow, because GetAssemblyInfo uses it as the Code filter.
            structAssemblyInstance.StepInstanceId = sStepInstanceId
            structAssemblyInstance.ShapeType = GetShapeType(sConnectionString, sProviderString)
            GetAssemblyInfo(sConnectionString, sProviderString)
            Me.oShape = Instance(oToken)
            ' Only the connection string is copied onto the new shape. If the type derives from
            ' ShapeBase, its sProviderString stays "SqlClient" whatever provider was passed here.
            Me.oShape.ConnString = sConnectionString
        End Sub

#Region "Private methods"

        ''' <summary>
        ''' Loads the assembly for current shape
        ''' </summary>
        ''' <param name="oToken">SecurityToken</param>
        ''' <returns>Instance object</returns>
        ''' <remarks></remarks>
        Private Function Instance(ByVal oToken As SecurityToken) As Object
            ' Assembly.Load runs outside the Try, so its failures propagate unwrapped. Trailing
            ' whitespace is trimmed from the class name before the type lookup. If the type is not
            ' found, GetType returns Nothing and CreateInstance fails inside the Try.
            Dim oType As Type = System.Reflection.Assembly.Load(structAssemblyInstance.ShapeDLL).GetType(structAssemblyInstance.ShapeClass.TrimEnd())
            Try
                Return System.Activator.CreateInstance(oType)
            Catch exp As Exception
                ' The wrapped exception keeps the message and the inner exception of the caught
                ' error.
                Throw New Exception(exp.Message, exp.InnerException)
            End Try
        End Function

        ''' <summary>
        ''' Gets the AssemblyInfo - dll and class path
        ''' </summary>
        ''' <param name="sConnectionString">ConnectionString</param>
        ''' <param name="sProviderString">ProviderString</param>
        ''' <remarks></remarks>
        Private Sub GetAssemblyInfo(ByVal sConnectionString As String, ByVal sProviderString As String)
            Dim oReader As IDataReader = Nothing
            Dim objDB As DBAccess = Nothing
            Dim objParamList As New ArrayList
            Dim sSQL As String = String.Empty

            Try
                ' String.Compare treats Nothing as less than String.Empty. So a Nothing connection
                ' string takes the second branch, while only "" uses the default constructor.
                If (String.Compare(sConnectionString, String.Empty) = 0) Then
                    objDB = New DBAccess()
                Else
                    objDB = New DBAccess(sConnectionString, sProviderString)
                End If

                ' Rows flagged Deleted are skipped, and only the first matching row is read.
                sSQL = "SELECT ShapeDLL, ShapeClass FROM WorkflowShapes  WITH (NOLOCK) WHERE Deleted=0 and Code=?"
                objParamList.Add(New CPDBParameter("@Code", DbType.String, structAssemblyInstance.ShapeType))
                ' CloseConnection ties the connection's lifetime to the reader, which the Finally
                ' block closes.
                oReader = objDB.ExecuteReader(sSQL, objParamList, System.Data.CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' With no matching row, ShapeDLL and ShapeClass stay Nothing, and Instance then
                ' fails on Assembly.Load.
                If oReader.Read Then
                    structAssemblyInstance.ShapeDLL = oReader.GetString(0)
                    structAssemblyInstance.ShapeClass = oReader.GetString(1)
                End If

            Catch exp As Exception
                Throw New Exception(exp.Message, exp.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    If Not oReader.IsClosed Then
                        oReader.Close()
                    End If
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not objDB Is Nothing Then
                    objDB.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Find shapetype provided by process instance step id
        ''' </summary>
        ''' <param name="sConnectionString">ConnectionString</param>
        ''' <param name="sProviderString">ProviderString</param>
        ''' <remarks></remarks>
        Private Function GetShapeType(ByVal sConnectionString As String, ByVal sProviderString As String) As String
            Dim objDB As DBAccess = Nothing

            Try

                If (String.Compare(sConnectionString, String.Empty) = 0) Then
                    objDB = New DBAccess()
                Else
                    objDB = New DBAccess(sConnectionString, sProviderString)
                End If

                ' Step is a normal workflow step
                Dim oRetval As Object
                ' The step instance table is checked first; its StepType value becomes the shape
                ' code looked up in WorkflowShapes.
                Dim sSQL As String = "SELECT StepType FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"
                Dim objParamList As ArrayList = New ArrayList
                objParamList.Add(New CPDBParameter("@ToStepId", DbType.Guid, GetGUID(structAssemblyInstance.StepInstanceId)))
                oRetval = objDB.ExecuteScalar(sSQL, objParamList, System.Data.CommandType.Text, 0)
                ' Any non-Nothing result returns here, so a DBNull StepType returns "" without
                ' trying the state-step lookup.
                If Not (oRetval Is Nothing) Then
                    Return oRetval.ToString()
                End If

                'STT step
                sSQL = "SELECT 1 FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId=?"
                objParamList = New ArrayList
                objParamList.Add(New CPDBParameter("@ToStepId", DbType.Guid, GetGUID(structAssemblyInstance.StepInstanceId)))
                oRetval = objDB.ExecuteScalar(sSQL, objParamList, System.Data.CommandType.Text, 0)

                ' An id found only as a StateStepId in WorkflowStateStep maps to the code "STT".
                ' An id found in neither table yields an empty code.
                If Not (oRetval Is Nothing) Then
                    Return "STT"
                End If

                ' No shape found
                Return String.Empty

            Catch exp As Exception
                Throw New Exception(exp.Message, exp.InnerException)
            Finally
                If Not objDB Is Nothing Then
                    objDB.ReleaseObjects()
                End If
            End Try

        End Function

#End Region

    End Class

End Namespace
