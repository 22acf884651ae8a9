#Region "Imports"
Imports System.Data.SqlClient
Imports Albezo.LegacyInterface.Data.Common
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
#End Region

Namespace Task
    <ClassInterface(ClassInterfaceType.AutoDual), Guid("a69f6dad-ef5e-488a-8482-9e9cd86ff1d6"), ComVisible(True), ProgId("CPTask.Assignment")> Public Class Assignment
        Inherits Executor

#Region "Const"
        Private Const msOBJECT_NAME As String = "Albezo.Task.Assignment"
#End Region
        ''' <summary>
        ''' This function will update the task assignments for the passed in parameters
        ''' </summary>
        ''' <param name="oDBConnection">The connection object.</param>
        ''' <param name="sTaskId">Task Id</param>
        ''' <param name="sGlobalWorkGroupId">Global Workgroup Id to which task belongs</param>
        ''' <param name="sWorkGroupId">Workgroup Id to which given resource belongs </param>
        ''' <param name="sResourceId">Resource Id </param>
        ''' <param name="sUpdatedBy">User Id</param>
        ''' <param name="avParameters">parameters array which will indicate which field values needs to be updated</param>
        ''' <returns>0 on success</returns>
        ''' <remarks>N/A</remarks>
        Public Function UpdateAssignment(ByVal oDBConnection As Object, ByVal sTaskId As String, ByVal sGlobalWorkGroupId As String, ByVal sWorkGroupId As String, ByVal sResourceId As String, ByVal sUpdatedBy As String, ByVal ParamArray avParameters() As Object) As Integer
            Dim sSql As String = String.Empty
            Dim vParameters As Object
            Dim iParameters As Short
            Dim sbUpd As New System.Text.StringBuilder(500)
            Dim bAssignmentChanged As Boolean
            'On any unexpected error go to the error handler to raise an event to the event log.
            On Error GoTo L0
            ' If any id or the user is missing, nothing is written and the function returns 0.
            If Len(sUpdatedBy) = 0 Or _
            Len(sTaskId) = 0 Or _
            Len(sGlobalWorkGroupId) = 0 Or _
            Len(sWorkGroupId) = 0 Or _
            Len(sResourceId) = 0 Then Exit Function
            'Check if it's required to update Assignment = Means update PlannedStart or PlannedFinish or PlannedHours
            ' Otherwise it's a NFT changes only 
            Dim parametersList As List(Of Object) = avParameters.ToList()
            ' Changing PlannedStart, PlannedFinish, PlannedHours or LoadingMethod (matched
            ' case-insensitively on element 0 of each parameter) means the daily allocations must
            ' be recalculated; any other column is updated without recalculation.
            If (parametersList.Where(Function(x) (String.Compare(x(0), "PlannedStart", StringComparison.OrdinalIgnoreCase) = 0 _
             OrElse String.Compare(x(0), "PlannedFinish", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(x(0), "PlannedHours", StringComparison.OrdinalIgnoreCase) = 0 _
             OrElse String.Compare(x(0), "LoadingMethod", StringComparison.OrdinalIgnoreCase) = 0))).Count > 0 Then
                bAssignmentChanged = True
            End If

            If UBound(avParameters) > -1 Then
                For iParameters = LBound(avParameters) To UBound(avParameters)
                    ' Each column name is bracketed and any "]" inside it is doubled so the name
                    ' cannot end the identifier early. Each column gets one "?" placeholder, in
                    ' the same order as avParameters.
                    sSql = sSql & "[" & Replace(CStr(avParameters(iParameters)(0)), "]", "]]") & "] = ?, "
                Next
                ' Placeholder order here is column values, then UpdatedBy, TaskId, ResourceId,
                ' GlobalWorkgroupId, WorkgroupId, and it must match the order in which vParameters
                ' is filled below.
                sbUpd.Append(" UPDATE TaskAssignment SET " & sSql & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE TaskId = ? AND ResourceId = ? AND GlobalWorkgroupId = ? AND WorkgroupId  = ?")
                If bAssignmentChanged Then
                    ' This runs in the same batch after the UPDATE, so it reads the row's new
                    ' dates, hours and loading method and passes them to SaveDailyAllocation. Its
                    ' two extra placeholders, TaskId and ResourceId, are filled last.
                    sbUpd.Append("  DECLARE  @TT_TaskAssignmentDataPar  AS TT_TaskAssignmentData, " _
                 & " @TT_TaskAssignmentDailyDataPar AS  TT_TaskAssignmentDailyData, @TT_AssignmentFiscalDataParam  AS TT_AssignmentFiscalData " _
                 & " INSERT INTO  @TT_TaskAssignmentDataPar (ProjectId,TaskId ,TaskAssignmentId,ResourceId,PlannedStart,PlannedFinish,PlannedHours, LoadingMethod) " _
                 & " select ta.ProjectId, ta.TaskId, ta.TaskAssignmentId, ta.ResourceId, ta.PlannedStart, ta.PlannedFinish, ta.PlannedHours, ta.LoadingMethod " _
                 & " FROM  TaskAssignment  ta WITH (NOLOCK) WHERE Ta.TaskId =? AND  ResourceId=? AND ta.Deleted=0x0 " _
               & " EXEC  SaveDailyAllocation @TT_TaskAssignmentDataPar,  @TT_TaskAssignmentDailyDataPar, @TT_AssignmentFiscalDataParam ")

                End If


            End If

            vParameters = ASPParmTOADOParm(New Object() {avParameters})
            ' iParameters is the last index of the column parameters; the fixed parameters follow
            ' it. For example, with two columns and a recalculation, iParameters is 1 and the
            ' array grows to index 8.
            iParameters = UBound(vParameters)
            If bAssignmentChanged Then
                ' Five fixed parameters plus two more for the allocation batch.
                ReDim Preserve vParameters(iParameters + 7)
            Else
                ReDim Preserve vParameters(iParameters + 5)
            End If
            vParameters(iParameters + 1) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sUpdatedBy)}
            vParameters(iParameters + 2) = New Object() {"TaskId", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
            vParameters(iParameters + 3) = New Object() {"ResourceId", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sResourceId)}
            vParameters(iParameters + 4) = New Object() {"GlobalWorkGroupId", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sGlobalWorkGroupId)}
            vParameters(iParameters + 5) = New Object() {"WorkGroupId", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sWorkGroupId)}
            If bAssignmentChanged Then
                vParameters(iParameters + 6) = New Object() {"TaskId1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
                vParameters(iParameters + 7) = New Object() {"ResourceId1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sResourceId)}
            End If
            MainExecute(oDBConnection, msConnectionString, True, sbUpd.ToString(), New Object() {vParameters})
            ' Leaves before the handler so a successful update returns 0.
            Exit Function
L0:
            ' -1 tells the caller the update failed; the error is also written to the event log.
            UpdateAssignment = -1
            RaiseErrorToEventLog(True)
        End Function
        ''' <summary>
        ''' Lists the change history of one resource's assignment on a task, oldest change first. On
        ''' error it returns Nothing after logging.
        ''' </summary>
        Public Function GetTaskAssignmentHistory(ByVal oDBConnection As Object, ByVal sTaskId As String, ByVal sResourceId As String) As ADODB.Recordset
            Dim vParameters(1) As Object
            Dim sSql As String = String.Empty
            'On any unexpected error go to the error handler to raise an event to the event log.
            On Error GoTo L0
            'Select Distinct on Changed date to getrid of double records with different SessionId's. This happens due to background process.
            sSql = "SELECT DISTINCT T.ChangedDate, T.AppliedDate, B.Description " _
                 & "FROM TaskAssignmentHistory T LEFT OUTER JOIN  BillingRole B ON T.BillingRole = B.BillingRoleId " _
                 & "WHERE T.TaskId = ? AND T.ResourceId = ? " _
                 & "ORDER BY T.ChangedDate "

            ' Placeholders are positional, so P1 must be the task id and P2 the resource id.
            vParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sTaskId)}
            vParameters(1) = New Object() {"P2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sResourceId)}
            GetTaskAssignmentHistory = MainExecute(oDBConnection, msConnectionString, True, sSql, New Object() {vParameters})
            Exit Function
L0:
            RaiseErrorToEventLog(True)
        End Function

        ''' <summary>
        ''' This function will fetch the details of preferred task resources for the passed in tasks.
        ''' </summary>
        ''' <param name="oDBConnection">The connection object.</param>
        ''' <param name="sData">string that specifies which resources needs to be brought</param>
        ''' <param name="sId">Task Id</param>
        ''' <param name="bFedAudit">FedAudit flag</param>
        ''' <returns>Recordset</returns>
        ''' <remarks>N/A</remarks>
        Public Function GetTaskResource(ByVal oDBConnection As Object, ByVal sData As String, ByVal sId As String, ByVal bFedAudit As Boolean) As ADODB.Recordset
            Dim sSP As String = String.Empty
            Dim vParameters(1) As Object
            Dim sIncludeExemptRes As String = String.Empty
            'On any unexpected error go to the error handler to raise an event to the event log.
            On Error GoTo L0
            ' Without a task id, Nothing is returned and no procedure is called.
            If Len(sId) = 0 Then Exit Function
            'set the SP name 
            Select Case sData
                Case "PREFERRES"
                    sSP = "PreferredTaskResource"
                Case "PROJECTRES"
                    sSP = "GetProjectedResource"
                Case "PROJECTRESEXEMPT"
                    sSP = "GetProjectedExemptResource"
                    ' PROJECTRESEXEMPT and EXEMPTRES call the same procedure and differ only in
                    ' the GetProjRes flag, True here and False below.
                    sIncludeExemptRes = "1"
                Case "EXEMPTRES"
                    sSP = "GetProjectedExemptResource"
                    sIncludeExemptRes = "0"
            End Select

            vParameters(0) = New Object() {"Id", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sId)}
            vParameters(1) = New Object() {"FedAudit", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, bFedAudit}
            ' Only GetProjectedExemptResource takes the third GetProjRes parameter, so the array
            ' is grown just for those two cases.
            If Len(sIncludeExemptRes) > 0 Then
                ReDim Preserve vParameters(2)
                If sIncludeExemptRes = "0" Then
                    vParameters(2) = New Object() {"GetProjRes", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, False}
                Else
                    vParameters(2) = New Object() {"GetProjRes", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, True}
                End If
            End If

            ' Return leaves before the handler, so L0 runs only on an error.
            Return MainExecuteSP(oDBConnection, msConnectionString, True, sSP, New Object() {vParameters})
L0:
            RaiseErrorToEventLog(True)
        End Function
    End Class
End Namespace
