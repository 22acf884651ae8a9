Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports Albezo.LegacyInterface.Common

Namespace Task
    <System.Runtime.InteropServices.Guid("e3d0a972-a673-4975-9ada-e29003afddb5"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ProgId("CPTask.Task")> _
    Public Class Task
        Inherits Executor
        '********************************************************************************************
        '*	Module Name: Tasks Module
        '*
        '*	Description: All of the remote tasks code is encapsulated within this class	
        '*
        '********************************************************************************************

        Const msOBJECT_NAME As String = "Albezo.Task.Main"

        Private Function QuoteIdentifier(ByVal sName As String) As String
            Return "[" & Replace(sName, "]", "]]") & "]"
        End Function

        Public Function Add(ByVal oDBConnection As Object, _
                            ByVal sTaskId As String, _
                            ByVal sCustomerId As String, _
                            ByVal sEngagementId As String, _
                            ByVal sProjectId As String, _
                            ByVal sCreatedBy As String, _
                            ByVal oWBSOrder As Object, _
                            ByVal ParamArray avParameters() As Object) As Integer
            '*******************************************************************************************
            '*  Procedure Name: Add
            '*
            '*	Description:	Adds a task in the Tasks table. IMPORTANT * The Task that is added 
            '*                  must have the Project columns as mandatory, once are both ones optional 
            '*                  at the database level. The Project columns are fundamental to the funcionality
            '*                  and usage off the component, at a Legacy level and UI
            '*                    
            '*  Parameters:
            '*      oDBConnection   : Database connection object
            '*      sTaskId         : Task Unique Id
            '*      sCustomerId     : Customer Id
            '*      sEngagementId   : Engagement Id
            '*      sProjectId      : Project Id
            '*      sCreatedBy      : User's Id that created the task
            '*      oWBSOrder       : Work Breakdown Structure Order
            '*      avParameters :  The INSERT params, as parameter array
            '*
            '*	Returns:		0 		: Success
            '*                  others  : Error (Error Message)
            '*******************************************************************************************

            Dim oCPDBConnection As TransactionHelper
            Dim sSQLCommand As String = String.Empty
            Dim sADOCommand As String = String.Empty
            Dim i As Short
            Dim oParms As Object
            Dim iWBSOrder As Short

            oCPDBConnection = New TransactionHelper(oDBConnection, msConnectionString)
            oDBConnection = oCPDBConnection

            On Error GoTo ProcError

            iWBSOrder = CShort(oWBSOrder)
            If Len(sTaskId) = 0 Or _
                Len(sProjectId) = 0 Or _
                Len(sCreatedBy) = 0 Or _
                Len(sCustomerId) = 0 Or _
                Len(sEngagementId) = 0 Then
                Add = -1
                Exit Function
            End If

            'build the insert SQL
            If UBound(avParameters) > -1 Then
                sSQLCommand = "("
                sADOCommand = "("
                For i = LBound(avParameters) To UBound(avParameters)
                    sSQLCommand = sSQLCommand & QuoteIdentifier(CStr(avParameters(i)(0))) & ", "
                    sADOCommand = sADOCommand & "?, "
                Next i
                sSQLCommand = sSQLCommand & "CustomerId, EngagementId, ProjectId, TaskId, WBSORDER, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn)"
                sADOCommand = sADOCommand & "?, ?, ?, ?, ?, ?, GetDate(), ?, GetDate())"

                sSQLCommand = "INSERT INTO Tasks " & sSQLCommand & " VALUES " & sADOCommand

            End If

            If Len(sSQLCommand) = 0 Then
                Add = -1
                Exit Function
            End If

            oParms = ASPParmTOADOParm(avParameters)

            'add the new ADO parameters to the collection
            i = CShort(UBound(oParms))
            ReDim Preserve oParms(i + 7)
            oParms(i + 1) = New Object(4) {"CustomerId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sCustomerId)}
            oParms(i + 2) = New Object(4) {"EngagementId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sEngagementId)}
            oParms(i + 3) = New Object(4) {"ProjectId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sProjectId)}
            oParms(i + 4) = New Object(4) {"TaskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
            oParms(i + 5) = New Object(4) {"iWBSOrder", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iWBSOrder}
            oParms(i + 6) = New Object(4) {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sCreatedBy)}
            oParms(i + 7) = New Object(4) {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sCreatedBy)}

            oCPDBConnection.StartTransactionIfNotStarted()

            'run the insert command
            MainExecute(oDBConnection, msConnectionString, True, sSQLCommand, oParms)

            'begin a transaction if not already started and insert Task's WBS
            oCPDBConnection.StartTransactionIfNotStarted()
            InsertWBS(oDBConnection, sTaskId, sProjectId, sCreatedBy, iWBSOrder)


            ' commit current transaction
            oCPDBConnection.CompleteTransactionIfActive()


            Exit Function

ProcError:
            Add = -1
            oCPDBConnection.AbortTransactionIfActive()
            RaiseErrorToEventLog(True)

        End Function


        Public Function Update(ByVal oDBConnection As Object, _
                                ByVal sTaskId As String, _
                                 ByVal sUpdatedBy As String, _
                                 ByVal ParamArray avParameters() As Object) As Integer
            '*******************************************************************************************
            '*  Function Name: Update
            '*
            '*	Description:	Updates gived task
            '* 
            '*  Parameters:
            '*      oDBConnection   : Database connection object
            '*      sTaskId         : Task Unique Id
            '*      sUpdatedBy      : Id of the user that updated the task
            '*      avParameters    : The UPDATE params, as parameter array
            '*
            '*
            '*	Returns:		0 		: Success
            '*                  others  : Error (Error Message)
            '*******************************************************************************************

            On Error GoTo ProcError

            Dim sSQL As String = String.Empty
            Dim oParms As Object
            Dim i As Short

            If Len(sTaskId) = 0 Or Len(sUpdatedBy) = 0 Then
                Update = -1
                Exit Function
            End If

            If UBound(avParameters) > -1 Then
                For i = LBound(avParameters) To UBound(avParameters)
                    sSQL = sSQL & QuoteIdentifier(CStr(avParameters(i)(0))) & " = ?, "
                Next i
                sSQL = "UPDATE Tasks SET " & sSQL & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE TaskId = ?"
            End If

            If Len(sSQL) = 0 Then
                Update = -1
                Exit Function
            End If

            oParms = ASPParmTOADOParm(avParameters)

            'add the new ADO parameters to the collection
            i = CShort(UBound(oParms))
            ReDim Preserve oParms(i + 2)
            oParms(i + 1) = New Object(4) {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sUpdatedBy)}
            oParms(i + 2) = New Object(4) {"TaskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}

            'run the update command
            MainExecute(oDBConnection, msConnectionString, True, sSQL, oParms)

            Exit Function

ProcError:
            Update = -1
            RaiseErrorToEventLog(True)

        End Function

        Private Function InsertWBS(ByVal oDBConnection As Object, _
                                    ByVal sTaskId As String, _
                                     ByVal sProjectId As String, _
                                      ByVal sUpdatedBy As String, _
                                       ByVal iWBSOrder As Short) As Integer
            '*******************************************************************************************
            '*  Function Name: InsertWBS
            '*
            '*	Description:	Insert Task WBS Based on parent task order WBS and current last task order WBS
            '*                  located in tasks having same parent task with same project id.
            '* 
            '*  Parameters:
            '*      oDBConnection    : Database connection object
            '*      sTaskId          : Task Unique Id
            '*      sProjectId       : Task project Id
            '*      sUpdatedBy       : User's Id that updated the task
            '*      iWBSOrder        : Task WBS Order
            '*
            '*
            '*	Returns:		 0 		: Success
            '*                   others  : Error (Error Message)
            '*******************************************************************************************

            On Error GoTo ProcError

            Dim sSQL As String = String.Empty
            Dim oParms As Object
            Dim oRS As ADODB.Recordset
            Dim iNext As Short
            Dim iDot As Short
            Dim sLevel As String = String.Empty

            'validate input parameters
            If Len(sTaskId) = 0 Or _
                Len(sProjectId) = 0 Or _
                Len(sUpdatedBy) = 0 Then
                InsertWBS = -1
                Exit Function
            End If

            'build the insert SQL

            sSQL = "SELECT WBS FROM Tasks  WITH (NOLOCK) WHERE ProjectID = ? AND WBSORDER = ? "

            ReDim oParms(1)
            oParms(0) = New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sProjectId)}
            oParms(1) = New Object() {"WBS", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, VB2SQLString(iWBSOrder - 1)}
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL, oParms)

            If oRS.EOF Then
                iNext = 1
            Else
                sLevel = SQL2VBString(oRS.Fields("WBS"))

                iDot = InStr(sLevel, ".")
                If iDot = 0 Then
                    iNext = CShort(sLevel) + 1
                Else
                    sLevel = Left(sLevel, iDot - 1)
                    iNext = CShort(sLevel) + 1
                End If

            End If
            oRS.Close()
            oRS = Nothing

            sSQL = "DECLARE  @TaskWBS AS TasksWBS, @IDCount INT =0; " & _
            "INSERT INTO @TaskWBS (TasKId, WBS) SELECT ?,? ; " & _
            "EXEC UpdateTasksWBS ?,?,@TaskWBS; " & _
            "SELECT @IDCount=ISNULL(MAX(ID),0) +1 FROM Tasks t WITH (NOLOCK) WHERE ProjectId= ? AND (t.Deleted=0x0 OR t.Draft=0x1); " & _
                "UPDATE Tasks SET ID=@IDCount  WHERE TaskId=?;"
            ReDim oParms(5)
            oParms(0) = New Object() {"TaskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
            oParms(1) = New Object() {"WBS", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, VB2SQLString(iNext)}
            oParms(2) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sUpdatedBy)}
            oParms(3) = New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sProjectId)}
            oParms(4) = New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sProjectId)}
            oParms(5) = New Object() {"TaskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
            'run the insert command
            MainExecute(oDBConnection, msConnectionString, True, sSQL, oParms)

            Exit Function

ProcError:
            InsertWBS = -1
            RaiseErrorToEventLog(True)
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then oRS.Close()
                oRS = Nothing
            End If

        End Function

        Public Function GetWBSORDER(ByVal oDBConnection As Object, _
                          ByVal sProjectId As String) As Integer
            '*******************************************************************************************
            '*  Function Name: GetWBSORDER
            '*
            '*	Description:	Returns highest existing WBSORDER of a particular task order 
            '*
            '*  Parameters:
            '*      oDBConnection : Database connection object
            '*      sProjectId    : Task Project Id
            '*
            '*	Returns:		Highest WBSORDER (0 if none), -1 on error
            '*******************************************************************************************

            On Error GoTo ProcError

            Dim sSQL As String = String.Empty
            Dim oParms(0) As Object
            Dim oRS As ADODB.Recordset

            GetWBSORDER = 0

            sSQL = "SELECT ISNULL(MAX(WBSORDER), 0) as MAXWBSORDER FROM Tasks  WITH (NOLOCK) WHERE ProjectId = ? AND Deleted = 0x0"

            'set up param binding
            oParms(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sProjectId)}

            'retrieve projects that match the search criteria
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL, oParms)

            If Not oRS.EOF Then
                GetWBSORDER = CType(oRS.Fields("MAXWBSORDER").Value, Integer)
            End If

            oRS.Close()
            oRS = Nothing

            Exit Function

ProcError:
            GetWBSORDER = -1
            RaiseErrorToEventLog(True)
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then oRS.Close()
                oRS = Nothing
            End If

        End Function

        Public Function Delete(ByVal oDBConnection As Object, _
                               ByVal sProjectId As String, _
                               ByVal sTaskId As String, _
                               ByVal sUpdatedBy As String, _
                               ByVal sWBS As String) As Integer
            '*******************************************************************************************
            '*  Function Name: Delete
            '*
            '*	Description:	Deletes the task and it's child tasks from the system 
            '*
            '*  Parameters:
            '*      oDBConnection   : Database connection object
            '*      sProjectId      : Task project Id
            '*      sTaskId         : Task Unique Id
            '*      sUpdatedBy      : User's Id that deleted the task
            '*      sWBS            : Task Work Breakdown Structure
            '*
            '*	Returns:		0 		: Success
            '*                  others  : Error (Error Message)
            '*******************************************************************************************

            Dim oParms(4) As Object
            Dim oReturn As Object = Nothing

            On Error GoTo ProcError

            If Len(sProjectId) = 0 Or _
            Len(sTaskId) = 0 Or _
            Len(sWBS) = 0 Or _
            Len(sUpdatedBy) = 0 Then
                Delete = -1
                Exit Function
            End If

            oParms(0) = New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sProjectId)}
            oParms(1) = New Object() {"WBS", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, VB2SQLString(sWBS)}
            oParms(2) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sUpdatedBy)}
            oParms(3) = New Object() {"TaskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
            oParms(4) = New Object() {"deleted", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamOutput}
            MainExecuteSPParams(oDBConnection, msConnectionString, True, "DeleteTask", oReturn, oParms)

            If IsNumeric(oReturn(0)(1)) Then
                If CShort(oReturn(0)(1)) <> 0 Then
                    Delete = CShort(oReturn(0)(1))
                    Exit Function
                End If
            End If

            Exit Function

ProcError:
            Delete = -1
            RaiseErrorToEventLog(True)

        End Function


        Public Function AddTaskWorkDefaults(ByVal oDBConnection As Object, _
                                    ByVal sTaskId As String, _
                                    ByVal sWorkLocationGroupId As String, _
                                    ByVal sWorkLocationId As String, _
                                    ByVal sWorkCodeCategoryId As String, _
                                    ByVal WorkCodeId As String) As Integer
            '*******************************************************************************************
            '*  Function Name: AddTaskWorkDefaults
            '*
            '*	Description:	Insert Default Codes for Specific Task
            '* 
            '*  Parameters:
            '*      oDBConnection       : Database connection object
            '*      sTaskId             : Task Unique Id
            '*      sWorkLocationGroupId: Task Location Group Id
            '*      sWorkLocationId     : Task Work Location Id
            '*      sWorkCodeCategoryId : Task Work Code Category Id
            '*      WorkCodeId          : Task Work Code Id
            '*
            '*	Returns:		0       : Success
            '*                  others  : Error (Error Message)
            '*******************************************************************************************

            Dim oParms(4) As Object
            Dim sSQL As String = String.Empty

            On Error GoTo ProcError

            'validate input parameters
            If Len(sTaskId) = 0 Or _
                Len(sWorkLocationGroupId) = 0 Or _
                Len(sWorkLocationId) = 0 Or _
                Len(sWorkCodeCategoryId) = 0 Or _
                Len(WorkCodeId) = 0 Then
                AddTaskWorkDefaults = -1
                Exit Function
            End If

            sSQL = "INSERT INTO TaskWorkDefaults VALUES(?, ?, ?, ?, ?)"

            If Len(sSQL) = 0 Then
                Exit Function
            End If

            oParms(0) = New Object() {"TaskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
            oParms(1) = New Object() {"WorkLocationGroupId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sWorkLocationGroupId)}
            oParms(2) = New Object() {"WorkLocationId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sWorkLocationId)}
            oParms(3) = New Object() {"WorkCodeCategoryId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sWorkCodeCategoryId)}
            oParms(4) = New Object() {"WorkCodeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(WorkCodeId)}

            'run the insert command
            MainExecute(oDBConnection, msConnectionString, True, sSQL, oParms)


            Exit Function

ProcError:
            AddTaskWorkDefaults = -1
            RaiseErrorToEventLog(True)

        End Function

    End Class
End Namespace
