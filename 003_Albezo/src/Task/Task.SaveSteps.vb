' Loads a Task from a data reader row and writes the task's related rows (WBS, T_UDFXml values,
' formula fields, TaskHistory) through a DBAccess that the caller passes in. AssignTask copies
' whichever known columns the reader happens to contain onto a Task, so one mapper serves queries
' with different column sets. Each write helper builds a parameter list, runs one stored procedure
' or parameterized statement through ExecuteWithTran on the shared oDbAccess, and clears the list
' in Finally. IsRecordLocked differs: it opens its own DBAccess just to read. Every method rewraps
' any exception with its qualified name as a message prefix, and each Long-returning method
' returns 1 whenever it does not throw, including when a GUID check makes it skip its work.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions

Namespace Task
    Partial Public Class Task

#Region "Private Methods"
        ''' <summary>
        ''' Fills oCPTask from the reader's current row, so the caller must already have called
        ''' Read. For each property it looks the column up by name and assigns only when
        ''' GetColumnPosition gives a position above -1; a column the query lacks leaves that
        ''' property untouched. Id-like columns go through GetValue().ToString, which turns DBNull
        ''' into an empty string instead of throwing. GetString, GetBoolean, GetDateTime, GetInt32,
        ''' CStr, CBool, CInt and CDbl all throw on DBNull, and the Catch rewraps that.
        ''' </summary>
        Private Function AssignTask(ByVal oReader As System.Data.IDataReader, ByRef oCPTask As Task) As Long
            Try
                Dim nCol As Short
                With oCPTask
                    nCol = GetColumnPosition(oReader, Task.T_StatusNotRequired)
                    If nCol > -1 Then .StatusNotRequired = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_CustomerId)
                    ' Ids are uppercased as they are loaded. For example, a GUID column read as
                    ' "ab12…" is stored as "AB12…", and the writers below uppercase again before
                    ' calling New Guid.
                    If nCol > -1 Then .CustomerId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_CustomerName)
                    If nCol > -1 Then .CustomerName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_CustomerAltName)
                    If nCol > -1 Then .CustomerAltName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_EngagementId)
                    If nCol > -1 Then .EngagementId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_EngagementName)
                    If nCol > -1 Then .EngagementName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_EngagementAltName)
                    If nCol > -1 Then .EngagementAltName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_ProjectId)
                    If nCol > -1 Then .ProjectId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_CreatedBy)
                    If nCol > -1 Then .CreatedBy = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_CreatedByName)
                    If nCol > -1 Then .CreatedByName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_CreatedByAltName)
                    If nCol > -1 Then .CreatedByAltName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_CreatedOn)
                    ' CreatedOn and UpdatedOn receive the ToString text of whatever type the
                    ' column has, so for a date column the text follows the current culture's
                    ' format.
                    If nCol > -1 Then .CreatedOn = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_UpdatedBy)
                    If nCol > -1 Then .UpdatedBy = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_UpdatedByName)
                    If nCol > -1 Then .UpdatedByName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_UpdatedByAltName)
                    If nCol > -1 Then .UpdatedByAltName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_UpdatedOn)
                    If nCol > -1 Then .UpdatedOn = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_WBSOrder)

                    ' WBSOrder is the only integer here that is guarded against DBNull: a null
                    ' column yields 1, and a missing column leaves the old value.
                    If nCol > -1 Then
                        If oReader.IsDBNull(nCol) Then
                            .WBSOrder = 1
                        Else
                            .WBSOrder = oReader.GetInt32(nCol)
                        End If
                    End If

                    ' From here on, literal column names such as "WBS", "ProjectType" and
                    ' "pBillable" are mixed with the Task constants, so a query must return its
                    ' columns under exactly these names for them to be picked up.
                    nCol = GetColumnPosition(oReader, "WBS")
                    If nCol > -1 Then .WBS = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_TaskName)
                    If nCol > -1 Then .TaskName = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_Description)
                    If nCol > -1 Then .Description = oReader.GetString(nCol)


                    nCol = GetColumnPosition(oReader, Task.T_OpenTask)
                    If nCol > -1 Then .OpenTask = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_Billable)
                    If nCol > -1 Then .Billable = oReader.GetBoolean(nCol)

                    ' InitialBillable reads the same Billable column as the line above, so both
                    ' hold the same value right after loading. InsertTaskHistory writes
                    ' InitialBillable, not Billable, into the history row.
                    nCol = GetColumnPosition(oReader, Task.T_Billable)
                    If nCol > -1 Then .InitialBillable = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_AffectUtilization)
                    If nCol > -1 Then .AffectUtilization = oReader.GetBoolean(nCol)


                    nCol = GetColumnPosition(oReader, Task.T_FixedFee)
                    If nCol > -1 Then .FixedFee = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_PlannedStart)
                    ' GetDateTime throws on DBNull, so any query that returns the planned date
                    ' columns must return them non-null.
                    If nCol > -1 Then .PlannedStart = oReader.GetDateTime(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_PlannedFinish)
                    If nCol > -1 Then .PlannedFinish = oReader.GetDateTime(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_PlannedHours)
                    ' CDbl over GetValue accepts whatever numeric type the column has. A decimal
                    ' 7.5 becomes the Double 7.5, and an integer 8 becomes 8.0.
                    If nCol > -1 Then .PlannedHours = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_PlannedDays)
                    If nCol > -1 Then .PlannedDays = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_PlannedFTEs)
                    If nCol > -1 Then .PlannedFTEs = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_AssignmentPlannedHours)
                    If nCol > -1 Then .AssignmentPlannedHours = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_AssignmentPlannedDays)
                    If nCol > -1 Then .AssignmentPlannedDays = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_AssignmentPlannedFTEs)
                    If nCol > -1 Then .AssignmentPlannedFTEs = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_Locked)
                    If nCol > -1 Then .Locked = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_FixedFeeId)
                    If nCol > -1 Then .FixedFeeId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_UpdateAvailability)
                    If nCol > -1 Then .UpdateAvailability = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_Capital)
                    If nCol > -1 Then .Capital = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_Phase)
                    If nCol > -1 Then .Phase = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_BaselineStart)
                    ' The baseline dates are kept as strings. CStr of a DBNull value throws, so
                    ' these columns must also be non-null when present.
                    If nCol > -1 Then .BaselineStart = CStr(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_BaselineFinish)
                    If nCol > -1 Then .BaselineFinish = CStr(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_BaseLineHours)
                    If nCol > -1 Then .BaseLineHours = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_BaseLineDays)
                    If nCol > -1 Then .BaseLineDays = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_BaseLineFTEs)
                    If nCol > -1 Then .BaseLineFTEs = CDbl(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, "ProjectType")
                    If nCol > -1 Then .ProjectType = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, "pBillable")
                    ' These values land in ProjectBillable, ProjectName, ProAlternateName,
                    ' EngBillable and related Eng… properties, which sit beside the task's own
                    ' Billable and Name fields.
                    If nCol > -1 Then .ProjectBillable = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, "pName")
                    If nCol > -1 Then .ProjectName = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, "AltPName")
                    If nCol > -1 Then .ProAlternateName = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, "eBillable")
                    If nCol > -1 Then .EngBillable = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, "BillingType")
                    If nCol > -1 Then .EngBillingType = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, "DefaultBillingRole")
                    If nCol > -1 Then .EngDefaultBillingRole = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, "BillingOfficeId")
                    If nCol > -1 Then .EngBillingOfficeId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, "ForceFixedFeeSelection")
                    If nCol > -1 Then .ForceFixedfeeSelection = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, "AllowProjectOveride")
                    If nCol > -1 Then .AllowProjectOveride = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, "FixedFeeText")
                    If nCol > -1 Then .FixedFeeText = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, "SplitBilling")
                    If nCol > -1 Then .SplitBilling = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, "MainEngagementId")
                    If nCol > -1 Then .EngMainEngagementId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, "RequestNum")
                    If nCol > -1 Then .RequestNum = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, "Requestid")
                    If nCol > -1 Then .RequestId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_Milestone)
                    If nCol > -1 Then .Milestone = oReader.GetBoolean(nCol)


                    nCol = GetColumnPosition(oReader, Task.T_Completed)
                    If nCol > -1 Then .Completed = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_BillingRole)
                    If nCol > -1 Then .BillingRole = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_BillingRoleDescription)
                    If nCol > -1 Then .BillingRoleDescription = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_FunctionId)
                    If nCol > -1 Then .FunctionId = oReader.GetValue(nCol).ToString.ToUpper()

                    nCol = GetColumnPosition(oReader, Task.T_FunctionName)
                    If nCol > -1 Then .FunctionName = oReader.GetValue(nCol).ToString()

                    nCol = GetColumnPosition(oReader, Task.T_AllowTALocOverride)
                    If nCol > -1 Then .AllowTALocOverride = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_AllowTAWorkCodeOverride)
                    If nCol > -1 Then .AllowTAWorkCodeOverride = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, "CurFPStartDate")
                    ' CStr of a DateTime produces text in the current culture's format, so
                    ' CurFPStartDate, minTopPStartDate and minTopCStartDate hold strings whose
                    ' layout depends on the thread culture.
                    If nCol > -1 Then .CurFPStartDate = CStr(oReader.GetDateTime(nCol))

                    nCol = GetColumnPosition(oReader, "minTopPStartDate")
                    If nCol > -1 Then .minTopPStartDate = CStr(oReader.GetDateTime(nCol))

                    nCol = GetColumnPosition(oReader, "minTopCStartDate")
                    If nCol > -1 Then .minTopCStartDate = CStr(oReader.GetDateTime(nCol))

                    nCol = GetColumnPosition(oReader, "TaskFPCount")
                    If nCol > -1 Then .TaskFPCount = CInt(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, "MSP_TaskUniqueID")
                    If nCol > -1 Then .MSP_TaskUniqueID = CInt(oReader.GetValue(nCol))
                    nCol = GetColumnPosition(oReader, "TaskAprovedRequest")
                    If nCol > -1 Then .IsTaskAprovedRequest = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, "CoMgrandSumMgrFlag")
                    If nCol > -1 Then .CoMgrandSumMgrFlag = oReader.GetString(nCol)

                    nCol = GetColumnPosition(oReader, "ProjectManager")
                    ' IsProjectManager and UnAccessDependencyTask receive integers via CInt, not
                    ' booleans, so callers compare them as numbers.
                    If nCol > -1 Then .IsProjectManager = CInt(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, "UnAccessDependencyTask")
                    If nCol > -1 Then .UnAccessDependencyTask = CInt(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_RestrictOpenTasks)
                    If nCol > -1 Then .RestrictOpenTasks = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_IncludeChildWorkgroups)
                    If nCol > -1 Then .IncludeChildWorkgroups = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_IncludeInRD)
                    If nCol > -1 Then .IncludeInRD = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_IncludePlannedInRollup)
                    If nCol > -1 Then .IncludePlannedInRollup = oReader.GetBoolean(nCol)

                    nCol = GetColumnPosition(oReader, Task.T_TaskIdentity)
                    ' GetInt32 requires an int column and throws on DBNull.
                    If nCol > -1 Then .TaskIdentity = oReader.GetInt32(nCol)

                    nCol = GetColumnPosition(oReader, "TAIncludeInRD")
                    ' CBool over GetValue accepts bit or numeric columns, and any nonzero number
                    ' becomes True. For example, 2 gives True and 0 gives False.
                    If nCol > -1 Then .TAIncludeInRD = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, "TAExcludeInRD")
                    If nCol > -1 Then .TAExcludeInRD = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_ProductReadyToInvoice)
                    If nCol > -1 Then .ProductReadyToInvoice = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, "IsProductReadyToInvoice")
                    If nCol > -1 Then .IsProductReadyToInvoice = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_RestrictTimePlannedDates)
                    If nCol > -1 Then .RestrictTimePlannedDates = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_RestrictTimePlannedEfforts)
                    If nCol > -1 Then .RestrictTimePlannedEfforts = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_RestrictTaskAssignmentPlannedDates)
                    If nCol > -1 Then .RestrictTaskAssignmentPlannedDates = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_RestrictTaskAssignmentPlannedEfforts)
                    If nCol > -1 Then .RestrictTaskAssignmentPlannedEfforts = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_ServiceSchedulerEnabled)
                    If nCol > -1 Then .ServiceSchedulerEnabled = CBool(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_PPActivityId)
                    If nCol > -1 Then .PPActivityId = CStr(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_PPActivityLink)
                    If nCol > -1 Then .PPActivityLink = CStr(oReader.GetValue(nCol))

                    nCol = GetColumnPosition(oReader, Task.T_PPActivityCompletionDate)
                    ' PPActivityCompletionDate is the one nullable date: DBNull becomes Nothing,
                    ' while any other value is cast to DateTime?.
                    If nCol > -1 Then .PPActivityCompletionDate = If(oReader.IsDBNull(nCol), CType(Nothing, DateTime?), CType(oReader.GetValue(nCol), DateTime?))

                    nCol = GetColumnPosition(oReader, Task.T_IsPPActivityComplete)
                    If nCol > -1 Then .IsPPActivityComplete = CBool(oReader.GetValue(nCol))

                End With

            Catch ex As Exception
                ' Only the message is carried forward, with the method name as a prefix. A failure
                ' here reaches the caller as "Albezo.Task.AssignTask -> <message>", and each
                ' wrapping method adds one more prefix.
                Throw New Exception("Albezo.Task.AssignTask -> " & ex.Message)
            End Try
            ' 1 is reached only when no exception was thrown, and it carries no other information.
            Return 1
        End Function
        ''' <summary>
        ''' Calls INSERTWBS for sTaskId under this task's ProjectId, passing CreatedBy as the
        ''' resource, on the caller's oDbAccess. ToUpper throws on Nothing and New Guid throws
        ''' FormatException on a non-GUID string; both failures end in the Catch with this method's
        ''' prefix.
        ''' </summary>
        Private Function InsertWBS(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Long
            Dim arrParameters As New ArrayList
            Try
                arrParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(Me.ProjectId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(Me.CreatedBy.ToUpper)))
                ' @Level is declared as DbType.Boolean, so T_Level is sent as a bit value.
                arrParameters.Add(New CPDBParameter("@Level", DbType.Boolean, Me.T_Level))
                ' The parent-task parameter is added only when PTaskId has text. Len(Nothing) is 0
                ' in VB, so a Nothing PTaskId also omits it. The value actually sent comes from
                ' T_PTaskId.
                If Len(Me.PTaskId) > 0 Then arrParameters.Add(New CPDBParameter("@PTaskId", DbType.Guid, New Guid(Me.T_PTaskId.ToUpper)))
                oDbAccess.ExecuteWithTran("INSERTWBS", arrParameters, CommandType.StoredProcedure, 0)
            Catch ex As Exception
                Throw New Exception("Albezo.Task.InsertWBS -> " & ex.Message)
            Finally
                ' The list is cleared whether the call succeeded or threw.
                If Not arrParameters Is Nothing Then
                    arrParameters.Clear()
                    arrParameters = Nothing
                End If
            End Try
            Return 1
        End Function
        ''' <summary>
        ''' Sends the T_UDFXml text unparsed, as a single DbType.String, to UDF_SaveAll, together
        ''' with the entity abbreviation "TSK" and sResourceId as the updater. Its shape is whatever
        ''' that procedure expects.
        ''' </summary>
        Private Function UpdateUDF(ByVal sTaskId As String, ByVal sResourceId As String, ByRef oDbAccess As DBAccess) As Long
            Dim arrParameters As New ArrayList
            Try
                arrParameters.Add(New CPDBParameter("@EntityAbb", DbType.String, "TSK"))
                arrParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New Guid(sResourceId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@STRXML", DbType.String, Me.T_UDFXml))
                oDbAccess.ExecuteWithTran("UDF_SaveAll", arrParameters, CommandType.StoredProcedure, 0)
            Catch ex As Exception
                Throw New Exception("Albezo.Task.UpdateUDF -> " & ex.Message)
            Finally
                If Not arrParameters Is Nothing Then
                    arrParameters.Clear()
                    arrParameters = Nothing
                End If
            End Try
            Return 1
        End Function
        ''' <summary>
        ''' Runs two procedures in a fixed order on the same oDbAccess: ValidateFormulas for entity
        ''' "TASK", then UpdateUDFCalculationField for this task. Both receive the same billing
        ''' office argument. The entity id is sent as DbType.String rather than Guid, so sTaskId is
        ''' never parsed here and cannot raise FormatException.
        ''' </summary>
        Private Function UpdateUDFCalculationField(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Long
            Dim arrParameters As New ArrayList
            Try
                arrParameters.Add(New CPDBParameter("@sEntity", DbType.String, "TASK"))
                arrParameters.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, Guid.Empty))
                oDbAccess.ExecuteWithTran("ValidateFormulas", arrParameters, CommandType.StoredProcedure, 0)

                ' A fresh list is built for the second call. Appending to the old one would send
                ' @sEntity and @sBillingOfficeId twice.
                arrParameters = New ArrayList
                arrParameters.Add(New CPDBParameter("@sEntity", DbType.String, "TASK"))
                arrParameters.Add(New CPDBParameter("@sEntityId", DbType.String, sTaskId))
                arrParameters.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, Guid.Empty))
                oDbAccess.ExecuteWithTran("UpdateUDFCalculationField", arrParameters, CommandType.StoredProcedure, 0)
            Catch ex As Exception
                Throw New Exception("Albezo.Task.UpdateUDFCalculationField -> " & ex.Message)
            Finally
                If Not arrParameters Is Nothing Then
                    arrParameters.Clear()
                    arrParameters = Nothing
                End If
            End Try
            Return 1
        End Function
        ''' <summary>
        ''' Deletes every TaskHistory row for sTaskId. If ValidateGuidList rejects sTaskId, the
        ''' method returns 1 before running any SQL, which is the same result as a successful
        ''' delete, so the caller cannot tell the two cases apart.
        ''' </summary>
        Private Function ClearTaskHistory(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Long

            Dim sSql As String = String.Empty
            Dim arrParameters As New ArrayList

            If Not CPUtilities.ValidateGuidList(sTaskId) Then

                Return 1
            End If
            Try
                ' The statement has one ? mark, and exactly one parameter is added for it.
                sSql = "DELETE TaskHistory " & _
                    "WHERE TaskId =?"
                arrParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))

                oDbAccess.ExecuteWithTran(sSql, arrParameters, CommandType.Text, 0)

            Catch ex As Exception
                Throw New Exception("Albezo.Task.ClearTaskHistory -> " & ex.Message)
            Finally
                If Not arrParameters Is Nothing Then
                    arrParameters.Clear()
                    arrParameters = Nothing
                End If
            End Try
            Return 1
        End Function
        ''' <summary>
        ''' Appends one TaskHistory row for this task. The row records InitialBillable as Billable,
        ''' UpdatedBy as the changer and T_AppliedDate, under a newly generated TaskHistoryId.
        ''' </summary>
        Private Function InsertTaskHistory(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Long

            Dim sSql As String = String.Empty
            Dim sCurrentDate As String = String.Empty
            Dim sTaskHistoryId As String
            Dim arrParameters As New ArrayList

            ' VB's And does not short-circuit, so all five ValidateGuid calls run. If any of them
            ' fails, nothing is inserted and 1 is returned, just as on success.
            If Not (CPUtilities.ValidateGuid(Me.CustomerId) And CPUtilities.ValidateGuid(Me.EngagementId) And CPUtilities.ValidateGuid(Me.ProjectId) And CPUtilities.ValidateGuid(sTaskId) And CPUtilities.ValidateGuid(Me.UpdatedBy)) Then

                Return 1
            End If
            Try
                ' The statement lists nine columns but only eight ? marks, because ChangeDate
                ' takes the database server's GetDate(). The eight parameters below are therefore
                ' added in the order of the remaining marks, from CustomerId through AppliedDate.
                sSql = "INSERT INTO TaskHistory(CustomerId, EngagementId, ProjectId, TaskId, TaskHistoryId, Billable, ChangeDate, ChangedBy, AppliedDate) " & _
                " Values(?, ?, ?, ?, ?, ?, GetDate(), ?, ?) "
                ' Each call generates a new GUID, so repeated calls insert separate rows instead
                ' of colliding. Its string form is parsed straight back into a Guid below.
                sTaskHistoryId = System.Guid.NewGuid.ToString
                arrParameters.Add(New CPDBParameter("@CustomerId", DbType.Guid, New Guid(Me.CustomerId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@EngagementId", DbType.Guid, New Guid(Me.EngagementId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(Me.ProjectId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@TaskHistoryId", DbType.Guid, New Guid(sTaskHistoryId.ToUpper)))
                ' InitialBillable is the value AssignTask loaded from the Billable column.
                arrParameters.Add(New CPDBParameter("@Billable", DbType.Boolean, Me.InitialBillable))
                arrParameters.Add(New CPDBParameter("@ChangedBy", DbType.Guid, New Guid(Me.UpdatedBy.ToUpper)))
                arrParameters.Add(New CPDBParameter("@AppliedDate", DbType.DateTime, T_AppliedDate))
                oDbAccess.ExecuteWithTran(sSql, arrParameters, CommandType.Text, 0)

            Catch ex As Exception
                Throw New Exception("Albezo.Task.InsertTaskHistory -> " & ex.Message)
            Finally
                If Not arrParameters Is Nothing Then
                    arrParameters.Clear()
                    arrParameters = Nothing
                End If
            End Try
            Return 1
        End Function
        ''' <summary>
        ''' Returns the Resources.Name of whoever holds a "TSK" RecordLock on sRecordId, or an empty
        ''' string if there is no such lock or sRecordId is empty. Locks created by sResourceId are
        ''' excluded by the query, so the caller's own lock reads as unlocked.
        ''' </summary>
        Private Function IsRecordLocked(ByVal sRecordId As String, ByVal sResourceId As String, _
                 ByRef oDbAccess As DBAccess) As String
            Dim oDA As DBAccess = Nothing
            Dim arrParameters As New ArrayList
            Dim oReader As IDataReader = Nothing
            Dim strSQL As String = String.Empty

            Dim sReturn As String = String.Empty

            If Len(sRecordId) = 0 Then
                Return ""
            End If
            Try
                ' The method opens its own DBAccess rather than using oDbAccess. A connection
                ' string longer than one character is used together with msProvider; otherwise the
                ' parameterless constructor is used.
                If msConnectionString.Length > 1 Then
                    oDA = New DBAccess(msConnectionString, msProvider)
                Else
                    oDA = New DBAccess
                End If
                ' UPPER(RecordType) matches 'TSK' whatever case is stored. The NOLOCK hints read
                ' without waiting on other transactions' locks, so the result can include
                ' uncommitted rows.
                strSQL = "SELECT R.Name " & _
                    "FROM RecordLock RL  WITH (NOLOCK) " & _
                    "JOIN Resources R  WITH (NOLOCK) ON RL.CreatedBy = R.Resourceid " & _
                    "WHERE UPPER(RecordType)= 'TSK' " & _
                    "AND RL.RecordId = ? " & _
                    "AND RL.CreatedBy != ?"
                arrParameters.Add(New CPDBParameter("@RecordId", DbType.Guid, New Guid(sRecordId.ToUpper)))
                arrParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper)))

                ' CommandBehavior.CloseConnection ties the connection to the reader, so closing
                ' the reader in Finally also closes the connection.
                oReader = oDA.ExecuteReader(strSQL, arrParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
                ' Only the first row is read. There is no ORDER BY, so when several other
                ' resources hold locks, which name comes back is not fixed.
                If oReader.Read Then
                    sReturn = oReader.GetString(0)
                Else
                    sReturn = ""
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.IsRecordLocked -> " & ex.Message)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not arrParameters Is Nothing Then
                    arrParameters.Clear()
                    arrParameters = Nothing
                End If
                ' ReleaseObjects runs only on the DBAccess created above, never on the caller's
                ' oDbAccess.
                If Not oDA Is Nothing Then
                    oDA.ReleaseObjects()
                    oDA = Nothing
                End If
            End Try
            Return sReturn
        End Function

#End Region
    End Class
End Namespace
